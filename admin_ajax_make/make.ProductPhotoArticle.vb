Imports System.Web

Partial Public Class make

    ''' <summary>
    ''' Renders one product page and writes it to /&lt;sitePath&gt;product/article/&lt;id&gt;.html.
    ''' It always overwrites the file, unlike PhotoArticle, which can skip a file that already
    ''' exists.
    ''' </summary>
    Sub ProductArticle(id As String)
        Dim filePath As String
        filePath = "/" & Template.sitePath & "product/article/" & id & ".html"
        ' The request arguments have to be set before parseIndex so that the product template
        ' renders this id and not the previous one.
        Call Template.requestArrey("product/article/" & id)
        Call Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.ProductTemplatePath)
        Call Template.createTextFile(Template.Content, filePath, "")
        Call Fun.echo("已生成内容页：<a href='" & filePath & "' target=""_blank"">" & filePath & "</a><br/>")
    End Sub

    '生成所有商品内容页
    Sub MakeProductAllArticle()
        Dim makeFlag As String, makeType As String, page As String, sql As String, rs As Object, i As Integer
        ' Each request renders up to five pages, so responses are not cached and the script
        ' timeout is raised.
        HttpContext.Current.Response.CacheControl = "no-cache"
        HttpContext.Current.Server.ScriptTimeout = 99999
        makeFlag = False
        ' Arr(5) is the run mode. It is passed along every chained link, and "site" continues to
        ' the topic index once all products are done.
        makeType = Template.Arr(5)
        ' Arr(1) is the 1-based batch number, and an empty value starts at batch 1.
        If Template.Arr(1) = "" Then page = 1 Else page = CLng(Template.Arr(1))
        sql = "select {pre}id from {pre}product where {pre}recycle=0"
        If Not Fun.isNul(Template.Arr(2)) Then
            ' Arr(2) is an optional category. A non-numeric value stops the run with a message,
            ' and a numeric one limits the query to the ids from getTypeIds.
            If Not Fun.isNum(Template.Arr(2)) Then Call Fun.die("请选择商品分类") Else sql = sql & " and {pre}type in(" & Template.getTypeIds(Template.Arr(2), "") & ")"
        End If
        rs = Conn.db(sql, "records1")
        ' Batches hold five records. For example, 12 products give a pagecount of 3, and
        ' absolutepage 3 holds the last 2 products.
        rs.PageSize = 5
        Call Fun.echo("<div class=""container"">正在生成页面,每页5条,当前是第<font color='red'>" & page & "</font>页,共<font color='red'>" & rs.pagecount & "</font>页。<hr style=""border:1px solid #DEEFFA""/>")
        If Not rs.EOF Then
            rs.absolutepage = page
            ' Running into EOF inside the batch marks the run as finished. A full final batch also
            ' ends here, because the fifth movenext reaches EOF.
            For i = 0 To 4
                Call ProductArticle(rs(0))
                rs.movenext
                If rs.EOF Then
                    makeFlag = True
                    Exit For
                End If
            Next
        Else
            ' A query with no matching products counts as finished.
            makeFlag = True
        End If
        rs.Close
        rs = Nothing
        If makeFlag Then
            Call Fun.echo("已完成")
            If makeType = "site" Then Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, "?MakeTopicIndex/////" & makeType & ".html")
        Else
            Call Template.requestArrey("")
            ' Requests the next batch after a 1000 ms pause, keeping the category and mode in the
            ' Arr(2) and Arr(5) slots of the link.
            Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>暂停1秒后继续生成", 1000, "?" & Template.Arr(0) & "/" & (page + 1) & "/" & Template.Arr(2) & "///" & makeType & ".html")
        End If
    End Sub

    ''' <summary>
    ''' Once the day run for photos is finished in SiteDay mode, it chains to the product index.
    ''' </summary>
    Sub MakePhotoDaysView()
        Call MakeDaysView("photo", "?MakeProductIndex/////SiteDay.html")
    End Sub

    ''' <summary>
    ''' An empty nextLink ends the SiteDay chain after products.
    ''' </summary>
    Sub MakeProductDaysView()
        Call MakeDaysView("product", "")
    End Sub

    ''' <summary>
    ''' In SiteDay mode, videos chain to the news index.
    ''' </summary>
    Sub MakeVideoDaysView()
        Call MakeDaysView("video", "?MakeNewsIndex/////SiteDay.html")
    End Sub

    'kind 在 Arr(1) 日内的内容页; 每日生成(SiteDay)完成后转到 nextLink (空为结束)
    Sub MakeDaysView(ByVal kind As String, ByVal nextLink As String)
        Dim days As String, makeType As String, sql As String, records
        HttpContext.Current.Response.CacheControl = "no-cache"
        HttpContext.Current.Server.ScriptTimeout = 99999
        days = Template.Arr(1)
        makeType = Template.Arr(5)
        ' Keeps items whose datediff from now, in days, is below days+1. For example, Arr(1)=1
        ' keeps items that are 0 or 1 days old.
        sql = "SELECT {pre}id FROM {pre}" & kind & " where {pre}recycle=0 AND datediff('d',{pre}datetime," & Fun.getconfig("SqlNowString") & ")<" & (days + 1)
        records = conn.db(sql, "records1")
        Do While Not records.EOF
            ' Late-bound dispatch to kind & "Article", for example "photo" reaches PhotoArticle.
            ' That method must take the id as its only argument.
            Call CallByName(Me, kind & "Article", CallType.Method, records(0))
            records.movenext
        Loop
        records.Close
        records = Nothing
        Call Fun.echo(days & "日内内容页，已全部生成")
        ' Only SiteDay mode chains onward, and only when a next link is given.
        If makeType = "SiteDay" And nextLink <> "" Then
            Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, nextLink)
        End If
    End Sub

    '图片内容页所用的缩略图: 该图片的每张图做成 116x86 (photo/<yyyymm>_116x86/<id>_<组>_<张>.jpg)
    Sub PhotoMakePhoto(ByVal id As Integer)
        ' The id is passed as a query parameter. The stored pic value and datetime are handed to
        ' conn.MakePhoto116x86.
        Dim rs As Object = conn.db("select {pre}pic,{pre}datetime from {pre}photo where {pre}id=?", "", id)
        ' When no row matches, no thumbnails are made and rendering still goes ahead.
        If rs.Read() Then conn.MakePhoto116x86(rs(0).ToString(), rs(1).ToString(), CStr(id), "", "")
    End Sub

    Sub PhotoArticle(id As String)
        Dim filePath As String, make As Boolean
        filePath = "/" & Template.sitePath & "photo/article/" & id & ".html"
        ' When MakeFileSet is 1, every page is rewritten. Any other value skips pages whose file
        ' already exists.
        If Template.MakeFileSet = 1 Then
            make = True
        Else
            If Fun.isExistFile(filePath) = True Then make = False Else make = True
        End If
        If make Then
            ' CInt throws for a non-numeric id, before any file is written.
            Call PhotoMakePhoto(CInt(id))
            Call Template.requestArrey("article/" & id)
            Call Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.PhotoTemplatePath)
            Call Template.createTextFile(Template.Content, filePath, "")
            Call Fun.echo("已生成内容页：<a href=""" & filePath & """ target=""_blank"">" & filePath & "</a><br/>")
        Else
            Call Fun.echo("跳过内容页：<a href=""" & filePath & """ target=""_blank"">" & filePath & "</a><br/>")
        End If
    End Sub


End Class
