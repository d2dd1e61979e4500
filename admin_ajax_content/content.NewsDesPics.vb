Imports System
Imports System.Web
Partial Class content

    ''' <summary>
    ''' Each img src in des gets a numbered watermark copy and backup, then the rewritten body is
    ''' saved to the article with this id; a src whose AspJPEG call returns False is replaced with
    ''' an empty string.
    ''' </summary>
    Sub MakeDesPicWater(ByVal des As String, ByVal id As String, ByVal monthDir As String)
        Dim made As Boolean = False

        Dim i As Integer = 1
        Dim sMatch, matches
        Dim picPath As String, waterPath As String, bakPath As String
        ' Group 1 captures each img tag's src value, at least four characters long, ending at a
        ' quote.
        matches = Regex.Matches(des, "<img[\s\S]+?src=[""']?([^""']{4,}?)[""'][\S\s]*?[/]?>", RegexOptions.IgnoreCase)
        If matches.Count > 0 Then
            For Each sMatch In matches
                picPath = sMatch.Groups(1).Value
                ' For example, id 12 and i 2 give images/news/<monthDir>_water/12_2.png under the
                ' default template.
                waterPath = "/template/" & Template.defaultTemplate & "/images/news/" & monthDir & "_water/" & id & "_" & i & ".png"
                bakPath = "/template/" & Template.defaultTemplate & "/images/news/" & monthDir & "_bak/" & id & "_" & i & ".jpg"
                made = conn.AspJPEG(picPath, waterPath, bakPath, "", "")
                If made = False Then
                    waterPath = ""
                End If
                ' The counter advances for every image, failed or not, so file numbers follow the
                ' image's position in the body.
                i = i + 1
                des = Fun.replaceStr(des, picPath, waterPath)
            Next
        End If

        matches = Nothing
        ' Quotes are doubled because des is spliced into the SQL text, and CLng keeps the where
        ' clause numeric.
        des = Replace(des, "'", "''")
        conn.db("update {pre}news set {pre}des='" & des & "' where {pre}id=" & CLng(id), "execute")

    End Sub

    Sub ImportPhoto()
        Dim complete As Boolean = False
        Dim i As Integer
        Dim pages As String
        Dim rs
        Dim sql As String = "select {pre}id,{pre}name,{pre}des,{pre}pic from {pre}news where {pre}recycle=0 order by {pre}addtime desc"
        rs = conn.db(sql, "records1")
        ' Pages of 1000 match the loop below, so each request handles exactly one page.
        rs.pagesize = 1000
        pages = Template.Arr(3)
        ' Template.Arr(3) carries the page number, and an empty segment starts at page 1.
        If Fun.isNul(pages) Then pages = 1 Else pages = CLng(pages)
        ' A page past the end leaves the set at EOF, which ends the run.
        rs.absolutepage = pages
        If Not rs.eof Then
            Fun.echo("<font color=red>每页1000条共" & rs.pagecount & "页,正在开始处理第" & pages & "数据的的图片</font><br>")
            For i = 1 To 1000
                Fun.echo("<font color=red>编号：" & i & " ，标题：" & rs(1) & "</font><br/>")
                ImportPhotoPic(rs(0), rs(2), rs(3), Template.Arr(1), Template.Arr(2))

                rs.movenext()
                ' Reaching EOF here means no later page exists, so no next request is chained.
                If rs.eof Then complete = True : Exit For
            Next
            rs.close()
            rs = Nothing
        Else
            complete = True
        End If
        If complete = True Then
            Fun.echo("恭喜，所有资源库图片已经导入成功。")
        Else
            ' The next request keeps the first three path segments and asks for page pages + 1,
            ' which Template.Arr(3) reads back.
            conn.makeNextChannel("<br/>" & conn.getRunTime() & "<br/>暂停1秒后继续导入", 1000, "?" & Template.Arr(0) & "/" & Template.Arr(1) & "/" & Template.Arr(2) & "/" & (pages + 1) & ".html")
        End If

    End Sub

    ''' <summary>
    ''' Puts the first image src of des, minus the default template's images prefix, at item y
    ''' (counted from 0) of group x (counted from 1) in pic, padding with empty items or groups as
    ''' needed, then saves pic to the article.
    ''' </summary>
    Sub ImportPhotoPic(ByVal id As String, ByVal des As String, ByVal pic As String, ByVal x As String, ByVal y As String)
        Dim i As Integer
        Dim path1 As String
        Dim groups As String()
        Dim lastGroup As String
        Dim items As String()
        Dim lastItem As String
        Dim padding As String = ""
        path1 = regexFind(des, "<img[\s\S]+?src=[""']?([^""']{4,}?)[""'][\S\s]*?[/]?>")
        path1 = Replace(path1, "/template/" & Template.defaultTemplate & "/images/", "")
        groups = Split(pic, "{taldebex:###}")
        lastGroup = UBound(groups)
        ' x becomes 0-based; an existing group is edited in place, and a missing one is created.
        x = CLng(x) - 1
        If CLng(x) <= CLng(lastGroup) Then
            items = Split(groups(x), "{taldebex:##}")
            lastItem = UBound(items)
            ' The pic value is split into groups by ###, items by ##, and each item ends with
            ' {taldebex:#}x.
            If CLng(y) <= lastItem Then
                items(y) = path1 + "{taldebex:#}x"
                groups(x) = Join(items, "{taldebex:##}")
            Else
                ' Example: with one item (lastItem 0) and y = 2, this adds one empty item, and the
                ' path then lands at index 2.
                For i = lastItem + 2 To y
                    padding = padding + "{taldebex:##}{taldebex:#}x"
                Next
                padding = padding + "{taldebex:##}" + path1 + "{taldebex:#}x"
                groups(x) = groups(x) + padding
            End If
            pic = Join(groups, "{taldebex:###}")
        Else
            ' Adds separators until group x exists; with lastGroup 0 and x = 2, two are added,
            ' leaving group 2 empty.
            For i = lastGroup + 1 To x
                pic = pic + "{taldebex:###}"
            Next
            padding = pic
            ' The new group gets y items before the path, the first one empty, so the path again
            ' sits at index y.
            For i = 2 To y
                padding = padding + "{taldebex:##}{taldebex:#}x"
            Next
            pic = padding + "{taldebex:##}" + path1 + "{taldebex:#}x"
        End If

        conn.db("update {pre}news set {pre}pic='" + Replace(pic, "'", "''") + "' where {pre}id=" & CLng(id), "execute")
    End Sub

    ''' <summary>
    ''' Returns the first capture group of the first case-insensitive match, or an empty string when
    ''' nothing matches.
    ''' </summary>
    Public Function regexFind(ByVal str As String, ByVal pattern As String) As String
        Return Regex.Match(str, pattern, RegexOptions.IgnoreCase).Groups(1).Value
    End Function

    'Des内容图片的下载

    Sub NewsDesPicDown()
        HttpContext.Current.Response.CacheControl = "no-cache"
        '防止提前结束
        HttpContext.Current.Server.ScriptTimeout = 99999
        Dim hasMore As Boolean = False
        Dim i As Integer
        Dim pages As String
        Dim rs
        Dim sql As String = "select {pre}id,{pre}name,{pre}des from {pre}news where {pre}des like '%http://%' order by {pre}addtime desc"
        rs = conn.db(sql, "records1")
        rs.pagesize = 5
        ' This is the set size before this batch, compared afterwards to tell whether any article
        ' left the set.
        Dim setSize As Integer = rs.recordcount
        pages = Template.Arr(2)
        If Fun.isNul(pages) Then pages = 1 Else pages = CLng(pages)
        ' Downloaded articles leave the set, so the page asked for may be past its end.
        rs.absolutepage = pages
        If Not rs.eof Then
            ' The total is stored only when the session value is empty, so later batches show the
            ' first page count even as the set shrinks.
            If HttpContext.Current.Session("下载图片总页") = "" Then HttpContext.Current.Session("下载图片总页") = rs.pagecount
            Fun.echo("每页5条<font color=red>共" & HttpContext.Current.Session("下载图片总页") & "页,正在开始下载第" & pages & "页数据的的图片</font><br>")
            For i = 1 To 5
                Fun.echo("<font color=red>编号：" & i & " ，标题：" & rs(1) & "</font><br/>")
                downSingleDesPic(rs(2), rs(0))
                rs.movenext()
                ' hasMore stays False when the page is past the end or its last record ends the
                ' set, which ends the run.
                If rs.eof Then hasMore = False : Exit For
                hasMore = True
            Next
        End If

        rs.close()
        rs = Nothing
        If hasMore = True Then
            ' Downloaded articles leave the set and the rest move up: the same page is read again
            ' while a page shrinks the set, the next one once a page changes nothing.
            If conn.db("select count(*) from {pre}news where {pre}des like '%http://%'", "count") = setSize Then pages = pages + 1
            conn.makeNextChannel("<br/>" & conn.getRunTime() & " 暂停1秒后继续下载", 1000, "?" & Template.Arr(0) & "/" & Template.Arr(1) & "/" & pages & ".html")
        Else
            Fun.echo("恭喜，所有资源库图片已经成功下载到本地")
        End If
    End Sub
End Class
