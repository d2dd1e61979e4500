Imports System.Web

Partial Public Class make

    Sub ProductArticle(id As String)
        Dim ToFiletoFile As String
        ToFiletoFile = "/" & Template.sitePath & "product/article/" & id & ".html"
        Call Template.requestArrey("product/article/" & id)
        Call Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.ProductTemplatePath)
        Call Template.createTextFile(Template.Content, ToFiletoFile, "")
        Call Fun.echo("已生成内容页：<a href='" & ToFiletoFile & "' target=""_blank"">" & ToFiletoFile & "</a><br/>")
    End Sub

    '生成所有商品内容页
    Sub MakeProductAllArticle()
        Dim makeFlag As String, type1 As String, page1 As String, page2 As String, DebugRs As Object, i As Integer
        HttpContext.Current.Response.CacheControl = "no-cache"
        HttpContext.Current.Server.ScriptTimeout = 99999
        makeFlag = False
        type1 = Template.Arr(5)
        If Template.Arr(1) = "" Then page1 = 1 Else page1 = CLng(Template.Arr(1))
        page2 = "select {pre}id from {pre}product where {pre}recycle=0"
        If Not Fun.isNul(Template.Arr(2)) Then
            If Not Fun.isNum(Template.Arr(2)) Then Call Fun.die("请选择商品分类") Else page2 = page2 & " and {pre}type in(" & Template.getTypeIds(Template.Arr(2), "") & ")"
        End If
        DebugRs = Conn.db(page2, "records1")
        DebugRs.PageSize = 5
        Call Fun.echo("<div class=""container"">正在生成页面,每页5条,当前是第<font color='red'>" & page1 & "</font>页,共<font color='red'>" & DebugRs.pagecount & "</font>页。<hr style=""border:1px solid #DEEFFA""/>")
        If Not DebugRs.EOF Then
            DebugRs.absolutepage = page1
            For i = 0 To 4
                Call ProductArticle(DebugRs(0))
                DebugRs.movenext
                If DebugRs.EOF Then
                    makeFlag = True
                    Exit For
                End If
            Next
        Else
            makeFlag = True
        End If
        DebugRs.Close
        DebugRs = Nothing
        If makeFlag Then
            Call Fun.echo("已完成")
            If type1 = "site" Then Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, "?MakeTopicIndex/////" & type1 & ".html")
        Else
            Call Template.requestArrey("")
            Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>暂停1秒后继续生成", 1000, "?" & Template.Arr(0) & "/" & (page1 + 1) & "/" & Template.Arr(2) & "///" & type1 & ".html")
        End If
    End Sub

    Sub MakePhotoDaysView()
        Call MakeDaysView("photo", "?MakeProductIndex/////SiteDay.html")
    End Sub

    Sub MakeProductDaysView()
        Call MakeDaysView("product", "")
    End Sub

    Sub MakeVideoDaysView()
        Call MakeDaysView("video", "?MakeNewsIndex/////SiteDay.html")
    End Sub

    'kind 在 Arr(1) 日内的内容页; 每日生成(SiteDay)完成后转到 nextLink (空为结束)
    Sub MakeDaysView(ByVal kind As String, ByVal nextLink As String)
        Dim act As String, keep As String, sql As String, records
        HttpContext.Current.Response.CacheControl = "no-cache"
        HttpContext.Current.Server.ScriptTimeout = 99999
        act = Template.Arr(1)
        keep = Template.Arr(5)
        sql = "SELECT {pre}id FROM {pre}" & kind & " where {pre}recycle=0 AND datediff('d',{pre}datetime," & Fun.getconfig("SqlNowString") & ")<" & (act + 1)
        records = conn.db(sql, "records1")
        Do While Not records.EOF
            Call CallByName(Me, kind & "Article", CallType.Method, records(0))
            records.movenext
        Loop
        records.Close
        records = Nothing
        Call Fun.echo(act & "日内内容页，已全部生成")
        If keep = "SiteDay" And nextLink <> "" Then
            Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, nextLink)
        End If
    End Sub

    '图片内容页所用的缩略图: 该图片的每张图做成 116x86 (photo/<yyyymm>_116x86/<id>_<组>_<张>.jpg)
    Sub PhotoMakePhoto(ByVal id As Integer)
        Dim rs As Object = conn.db("select {pre}pic,{pre}datetime from {pre}photo where {pre}id=?", "", id)
        If rs.Read() Then conn.MakePhoto116x86(rs(0).ToString(), rs(1).ToString(), CStr(id), "", "")
    End Sub

    Sub PhotoArticle(id As String)
        Dim ToFiletoFile As String, make As Boolean
        ToFiletoFile = "/" & Template.sitePath & "photo/article/" & id & ".html"
        If Template.MakeFileSet = 1 Then
            make = True
        Else
            If Fun.isExistFile(ToFiletoFile) = True Then make = False Else make = True
        End If
        If make Then
            Call PhotoMakePhoto(CInt(id))
            Call Template.requestArrey("article/" & id)
            Dim url As String
            url = "/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.PhotoTemplatePath
            Call Template.parseIndex(url)
            Call Template.createTextFile(Template.Content, ToFiletoFile, "")
            Call Fun.echo("已生成内容页：<a href=""" & ToFiletoFile & """ target=""_blank"">" & ToFiletoFile & "</a><br/>")
        Else
            Call Fun.echo("跳过内容页：<a href=""" & ToFiletoFile & """ target=""_blank"">" & ToFiletoFile & "</a><br/>")
        End If
    End Sub


End Class
