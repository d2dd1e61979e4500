' Runs batch actions on news records for the admin content area: saving remote images from a
' description locally, deleting or hiding, restoring, and rebuilding article pages. Ids come from
' the posted pre_id field or from Template.Arr(1), are reduced to digits and commas, and are
' joined into an IN list for conn.db. Every rebuild goes through NewsMakeArticle, which passes
' each record to a separate make module. NewsMakeRadio and NewsMakeSelected set runMode2 before
' rebuilding and then return to the referrer.
Imports System.Web
Imports System.Text.RegularExpressions

Partial Public Class content

    Public Sub downSingleDesPic(ByVal des As String, ByVal id As String)
        Dim saved As String
        Dim i As Integer
        Dim body As String
        Dim imgMatch, imgs
        Dim imgUrl As String
        Dim localPath As String = ""
        Dim size As String
		i = 1
        ' Group 1 captures each img tag's src value, quoted or not, and it must be at least four
        ' characters long.
        imgs = Regex.Matches(des, "<img[\s\S]+?src=[""']?([^""']{4,}?)[""'][\S\s]*?[/]?>", RegexOptions.IgnoreCase)
        If imgs.Count > 0 Then
            For Each imgMatch In imgs
                imgUrl = imgMatch.Groups(1).Value
                If InStr(imgUrl, "http://") > 0 Then
                    body = conn.getRemoteContent(imgUrl, "body")
                    size = Len(body)
                    ' A response shorter than 2048 characters is reported as an invalid image and
                    ' is not saved.
                    If size < 2048 Then
                        Fun.echo("图片（<a target='_blank' href='" & HttpUtility.HtmlAttributeEncode(imgUrl) & "'>" & HttpUtility.HtmlEncode(imgUrl) & "</a>）地址无效！<br/>")
                    Else
                        ' The file name combines the record id and the tag's position. For
                        ' example, id 15 and the third tag give des_15_3.jpg in the default
                        ' template's images/news folder.
                        localPath = "/" & Template.sitePath & "template/" & Template.defaultTemplate & "/images/news/des_" & id & "_" & i & ".jpg"
                        saved = conn.createStreamFile(body, localPath)

                        If saved = False Then
                            ' A failed write goes to Fun.die instead of printing the success
                            ' message.
                            Fun.die("保存图片错误！")
                        Else
                            Fun.echo("图片(" & HttpUtility.HtmlEncode(localPath) & ")下载成功,大小为<font color=red>" & FormatNumber(size / 1024, 2) & "</font>KB <a target='_blank 'href='" & HttpUtility.HtmlAttributeEncode(localPath) & "'>预览图片</a><br/>")
                            ' The remote URL in the description is replaced with the local path,
                            ' so the stored HTML points at the saved copy.
                            des = Fun.replaceStr(des, imgUrl, localPath)
                        End If
                    End If
                End If
                i = i + 1

            Next
        End If
        imgs = Nothing
        ' Single quotes are doubled so the description can sit inside the SQL string literal.
        des = Replace(des, "'", "''")
        id = Regex.Replace(id & "", "[^0-9]", "")
		Call conn.db("update {pre}news set {pre}des='" & des & "' where {pre}id=" & id, "execute")
	End Sub
    '批量删除
    Public Sub NewsDelAll(ByVal sel As String)
        Dim Logstring As String, idList As String, srMax As String
        Dim srArr(,) As String, i As Integer, ids As String
        ids = Fun.getForm("pre_id", "post")
        ' When nothing is posted, the id is taken from the route segment, so the same handler
        ' serves both single and batch calls.
        If (Fun.isNul(ids)) Then ids = Template.Arr(1)
        idList = Fun.replaceStr(ids, " ", "")
        idList = Regex.Replace(idList & "", "[^0-9,]", "")

        If (Template.newsRunMode = "static" Or Template.IsCacheSearch <> 0) Then
            srArr = conn.db("select {pre}id,{pre}type,{pre}enname,{pre}datetime from {pre}news where {pre}id in(" & idList & ")", "array")
            srMax = UBound(srArr, 2)
            For i = 0 To srMax

            Next
        End If
        ' When sel is "del", rows are removed for good. Any other value sets recycle=1, which
        ' moves the rows to the recycle bin.
        If sel = "del" Then
            Call conn.db("DELETE FROM {pre}news WHERE {pre}id in(" & idList & ")", "execute")
            Logstring = "数据→新闻回收站→删除（新闻ID为：" & idList & "）"
        Else
            Call conn.db("UPDATE {pre}news SET {pre}recycle=1 WHERE {pre}id in(" & idList & ")", "execute")
            If Template.Arr(1) = "" Then
                Logstring = "数据→新闻管理→批量隐藏（新闻ID为：" & idList & "）"
            Else
                Logstring = "数据→新闻管理→隐藏（新闻ID为：" & idList & "）"
            End If
        End If
        Call admin.InsertLog(1, Logstring)
    End Sub
    '批量生成
    Public Sub NewsMakeRadio()
        Template.runMode2 = True
        Call NewsMakeArticle(Template.Arr(1))
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    Public Sub NewsMakeArticle(ByVal ids As String)
        ' Caching is turned off and the timeout is raised because one request may generate many
        ' pages.
        HttpContext.Current.Response.CacheControl = "no-cache"
        HttpContext.Current.Server.ScriptTimeout = 99999
        Dim rs As Object, sql As String
        ids = Regex.Replace(ids & "", "[^0-9,]", "")
        ' Only rows with recycle=0 are built. The id and description are passed to
        ' maker.NewsArticle in that order.
        sql = "select {pre}id,{pre}des from {pre}news where {pre}recycle=0 and {pre}id in(" & ids & ")"
		rs = conn.db(sql, "records1")
        '内容页由生成模块按本请求的模板设置生成
        Dim maker As Object = New admin_ajax_make.make()
        ' The maker is given this request's Template, so settings such as runMode2 carry over to
        ' it.
        maker.Template = Template
        While Not rs.eof
            maker.NewsArticle(rs(0), rs(1))
            rs.movenext()
        End While
        rs = Nothing
    End Sub
    '选中生成
    Public Sub NewsMakeSelected()
        Dim ids As String
        Template.runMode2 = True
        ids = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
        Call NewsMakeArticle(ids)
        Fun.alertMsg("", Fun.getRefer())
    End Sub

    '批量还原
    Public Sub NewsRestore()
        Dim Logstring As String, ids As String
        ' An empty route segment means a batch restore from the posted checkboxes. Otherwise the
        ' single id from the route is restored.
        If Template.Arr(1) = "" Then
            ids = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
            Logstring = "数据→商品回收站→批量还原（商品ID为：" & ids & "）"
        Else
            ids = Template.Arr(1)
            Logstring = "数据→商品回收站→还原（商品ID为：" & ids & "）"
        End If
        ids = Regex.Replace(ids & "", "[^0-9,]", "")
        Call conn.db("UPDATE {pre}news SET {pre}recycle=0 WHERE {pre}id in(" & ids & ")", "execute")
        Call admin.InsertLog(1, Logstring)
        If Template.newsRunMode = "static" Then
            ' In static mode, an auto-submitted form posts the restored ids and the referrer to
            ' NewsMakeSelected so the pages are rebuilt.
            Fun.echo("数据还原成功,准备重新生成....<form action=""?NewsMakeSelected.html"" id=""makehtml"" method=""post""><input type=""hidden"" name=""pre_id"" value=""" & HttpUtility.HtmlAttributeEncode(ids) & """><input type=""hidden"" name=""REFERER"" value=""" & HttpUtility.HtmlAttributeEncode(CStr(Fun.getRefer())) & """></form><script type=""text/javascript"">document.getElementById('makehtml').submit()</scr" & "ipt>")
        Else
            Fun.alertMsg("", Fun.getRefer())
        End If
    End Sub
End Class
