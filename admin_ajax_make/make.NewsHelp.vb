' Generates static HTML pages. MakeNewsAllArticle renders news articles five at a time and chains
' itself to the next page through makeNextChannel. VideoMakeSelected renders the video articles
' whose ids were posted. MakeHelp renders one help list page. State passes between calls through
' the shared Template.Arr slots, and BrandTemplatePath reads slots 0 and 1 to choose the template
' file.
Imports System.Web

Partial Public Class make
    '所有新闻
    Public Sub MakeNewsAllArticle()
        Dim makeType As String, sql As String, sCount As Integer
        Dim toPage As Integer, page As String
        Dim rs As Object
        Dim isMake As Boolean = True
        Dim makeMsg As String = ""
        ' Template.Arr slot 1 holds the page, slot 2 the type id and slot 5 the make mode; all
        ' three are written back into the next URL so the chain keeps its state.
        Dim typeArg As String = Template.Arr(2), i As Integer
        makeType = Template.Arr(5)
        HttpContext.Current.Response.CacheControl = "no-cache"
        HttpContext.Current.Server.ScriptTimeout = 99999
        If Fun.isNul(Template.Arr(1)) Then
            page = 1
        Else
            page = CLng(Template.Arr(1))
        End If
        If page = 1 Then
            sql = "select {pre}id,{pre}des from {pre}news where {pre}recycle=0"
        Else
            sql = "select {pre}id,{pre}des from {pre}news where {pre}recycle=0"
        End If
        ' The count is taken before any type filter is appended, so it covers all non-recycled
        ' news.
        sCount = conn.db("select count(*) from {pre}news where {pre}recycle=0", "count")
        If Not Fun.isNul(Template.Arr(2)) Then
            ' A non-numeric type id ends the request through Fun.die with the message.
            If Not Fun.isNum(Template.Arr(2)) Then
                makeMsg = "请选择新闻分类"
                isMake = False
            Else
                sql = sql & " and {pre}type in(" & Template.getTypeIds(typeArg, "") & ")"
            End If
        End If
        If Not isMake Then Fun.die(makeMsg)

        ' Example: 12 records / 5 = 2.4, which rounds up to 3 pages; a call with page 4 then takes
        ' the finished branch.
        toPage = Math.Ceiling(sCount / 5) '将x进行上舍入。
        If page <= toPage Then
            rs = conn.db(sql, "records1")
            ' With PageSize 5, setting AbsolutePage positions the recordset at that page's first
            ' row, e.g. page 3 starts at row 11.
            rs.PageSize = 5
            rs.AbsolutePage = page
            Fun.echo("<div class=""container"">共" & sCount & "条,正在生成页面,每页生成5条,当前是第<font color='red'>" & page & "</font>页,共<font color='red'>" & toPage & "</font>页。<hr style=""border:1px solid #DEEFFA""/>")
            For i = 1 To 5
                ' The last page can hold fewer than five rows, so EOF ends the loop early.
                If rs.EOF Then Exit For
                Call NewsArticle(rs(0), rs(1))
                rs.MoveNext()
            Next
            rs = Nothing
            ' The next page starts after 1000 ms. Example: page 2, type 7, mode site gives
            ' ?MakeNewsAllArticle/3/7///site.html, whose slots match the Template.Arr reads above.
            Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>暂停1秒后继续生成", 1000, "?MakeNewsAllArticle/" & (page + 1) & "/" & typeArg & "///" & makeType & ".html")
        Else
            Fun.echo("已完成")
            ' In "site" mode a finished news run hands over to photo index generation.
            If makeType = "site" Then
                Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, "?MakePhotoIndex/////" & makeType & ".html")
            End If
        End If

    End Sub
    Public Sub VideoMakeSelected()
        Dim i As Integer
        Dim KeyID As String
        Dim idList As String, ids() As String, lastIndex As String, savePath As String
        ' Spaces are stripped so input like "1, 2" splits cleanly; non-numeric entries are skipped
        ' below.
        idList = Fun.replacestr(Fun.getForm("pre_id", "post"), " ", "")
        ids = Split(idList, ",")
        lastIndex = UBound(ids)
        For i = 0 To lastIndex
            If Not Fun.isNum(ids(i)) Then
                Continue For
            End If
            savePath = "/" & Template.sitePath & "video/article/" & ids(i) & ".html"

            ' requestArrey fills Template.Arr from the path, then slots 0 and 1 are set explicitly
            ' so parsing runs in article mode for this id.
            Call Template.requestArrey("article/" & ids(i))
            Template.Arr(0) = "article"
            Template.Arr(1) = ids(i)
            KeyID = ids(i)
            Call Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.VideoTemplatePath)
            Call Template.createTextFile(Template.content, savePath, "")
            Fun.echo("<a href='" & savePath & "' target=""_blank"">" & savePath & "</a>已生成。<br/>")
            ' VideoPlay runs for the same id after its article page is written.
            VideoPlay(KeyID, "")
        Next
        ' After every id is processed, the user is sent back to the referring page.
        Fun.alertMsg("", Fun.getRefer)
    End Sub
    Public Sub MakeHelp()
        Dim tid As String, pagepath As String, makepath As String
        tid = Template.Arr(1)
        If Fun.isNul(tid) OrElse Not Fun.isNum(tid) Then
            Fun.die("请选择分类")
        End If
        ' Setting slot 0 to "list" makes BrandTemplatePath take its list branch and use tid as the
        ' type id.
        Template.Arr(0) = "list"
        pagepath = BrandTemplatePath("帮助/")
        Call Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & pagepath)
        makepath = "/" & Template.sitePath & "help/list/" & tid & ".html"
        Call Template.createTextFile(Template.content, makepath, "")
        Fun.echo("帮助页(" & makepath & ")生成完毕 <a target='_blank' href='" & makepath & "'><font color=red>浏览帮助页</font></a><br/>")
    End Sub
    Public Function BrandTemplatePath(pre_name As String) As String
        Dim Arr() As String, template_path As String
        Select Case Template.Arr(0).ToString
            Case "list"
                ' Index 0 of the returned array is used as the type id, 1 as the list template and
                ' 2 as the article template; an empty type id selects the 404 template.
                Arr = Template.getTemplateArray(CInt(Val(Template.Arr(1))))
                template_path = Arr(1)
                Template.currentTypeId = Arr(0)
                If Arr(0) = "" Then
                    template_path = "错误404.html"
                End If
            Case "article"
                If Fun.isNum(Template.Arr(1)) Then
                    Arr = Template.getTemplateArray(CInt(Val(Template.Arr(1))))
                    template_path = Arr(2)
                    Template.currentTypeId = Template.Arr(1)
                Else
                    template_path = pre_name & "错误404.html"
                End If
            Case ""
                template_path = pre_name & "首页.html"
            Case Else
                ' Any other slot 0 value is looked up as a custom template; if that file is
                ' missing, the 404 template is used.
                If Fun.isExistFile("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & pre_name & "自定义/" & Template.Arr(0) & ".html") Then
                    template_path = pre_name & "自定义/" & Template.Arr(0) & ".html"
                Else
                    template_path = pre_name & "错误404.html"
                End If
        End Select
        BrandTemplatePath = template_path
    End Function

End Class
