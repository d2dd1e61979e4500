Imports System.Web

Partial Public Class make


    ''' <summary>
    ''' The database connection is shared by every generation method in this class.
    ''' </summary>
    Dim conn = New MainClass.MainClass_DB()

    Public Sub MakePhotoAllArticle()
        ' Photo pages chain to the product index when a whole-site build finishes.
        Call MakeAllArticle("photo", "图片", "MakeProductIndex")
    End Sub

    Public Sub MakeVideoAllArticle()
        ' Video pages chain to the news index when a whole-site build finishes.
        Call MakeAllArticle("video", "视频", "MakeNewsIndex")
    End Sub

    '批量生成全部产品: kind 的内容页每页3条, 逐页接续; 全站生成(site)完成后转到 nextIndex
    Sub MakeAllArticle(ByVal kind As String, ByVal kindName As String, ByVal nextIndex As String)
        Dim i As Integer
        Dim makeType, Sql, isDone As String
        Dim rs As Object
        Dim pagenum As String
        ' The action and type are copied before Template.Arr changes, because the next-step URL is
        ' rebuilt from them.
        Dim typeArg As String = Template.Arr(2), action As String = Template.Arr(0)
        '获取传递过来的page
        HttpContext.Current.Response.CacheControl = "no-cache"
        HttpContext.Current.Server.ScriptTimeout = 99999
        isDone = false

        ' makeType is saved before Arr(5) is cleared, so it is still available when choosing the
        ' next URL.
        makeType = Template.Arr(5)
        Template.Arr(5) = ""

        If Template.Arr(1) = "" Then
            ' A blank page argument starts at page 1.
            pagenum = 1
        Else
            pagenum = CLng(Template.Arr(1))
        End If

        Sql = "select {pre}id from {pre}" & kind & " where {pre}recycle=0"
        ' No type gives every record that is not in the recycle bin. A non-numeric type stops with
        ' a prompt. A numeric type is expanded by getTypeIds into the id list.
        If Not Fun.isNul(Template.Arr(2)) Then
            If Not Fun.isNum(Template.Arr(2)) Then
                Fun.die("请选择" & kindName & "分类")
            Else
                Sql=Sql & " and {pre}type in(" & Template.getTypeIds(typeArg, "") & ")"
            End If
        End If

        rs = conn.db(Sql,"records1")
        ' Three records per page, so 10 records give 4 pages.
        rs.PageSize = 3
        Fun.echo("<div class=""container"">正在生成页面,每页3条,当前是第<font color='red'>" & pagenum & "</font>页,共<font color='red'>" & rs.pagecount & "</font>页。<hr style=""border:1px solid #DEEFFA""/>")

        If Not rs.EOF Then
            rs.absolutepage = pagenum
            For i = 0 To 2
                ' The method named kind & "Article", for example "photoArticle", is called by name
                ' with the record id. It must exist on this class and take that one argument.
                Call CallByName(Me, kind & "Article", CallType.Method, rs(0))
                rs.movenext()
                ' With 10 records, page 4 holds one: after it, movenext reaches EOF and the run is
                ' marked done. With 9 records, page 3 ends the run after its third record.
                If rs.EOF Then
                    isDone = True
                    Exit For
                End If
            Next

        Else
            ' An empty result set counts as finished straight away.
            isDone = True
        End If
        rs.Close()
        rs = Nothing

        If isDone = True Then
            Fun.echo("已完成")
            If makeType = "site" Then
                ' Only a whole-site build moves on to the next index, and it does so with no
                ' pause.
                Call makeNextChannel("<br/>" & Fun.getRunTime() & "<br/>", 0, "?" & nextIndex & "/////" & makeType & ".html")
            End If
        Else
            ' Otherwise the next page is requested with the same type and mode. Page 2 of
            ' MakePhotoAllArticle, type 5, site mode gives "?MakePhotoAllArticle/3/5///site.html".
            Call makeNextChannel("<br/>" & Fun.getRunTime() & "<br/>暂停1秒后继续生成", 100, "?" & action & "/" & CStr(pagenum + 1) & "/" & typeArg & "///" & makeType & ".html")
        End If
    End Sub
    '生成全部内容页
    Public Sub MakeNewsDaysView()
        HttpContext.Current.Response.CacheControl = "no-cache"
        HttpContext.Current.Server.ScriptTimeout = 99999

        Dim days As String
        Dim rs As Object
        Dim Sql As String
        Dim makeType As String = Template.Arr(5)
        days = Template.Arr(1)

        ' days is a string, so days+1 adds numerically. For example, "3" gives 4, which keeps
        ' articles whose datediff from now is 0 to 3 days.
        Sql = "SELECT {pre}id,{pre}des FROM {pre}news where {pre}recycle=0 AND datediff('d',{pre}datetime,"&Fun.getconfig("SqlNowString")&")<"&days+1

        rs = conn.db(Sql,"records1")
        Do While Not rs.EOF
            ' The description is passed so the article can also generate its extra pages.
            Call NewsArticle(rs(0),rs(1))
            rs.movenext()
        Loop
        rs.Close()
        rs = Nothing

        Fun.echo(days & "日内内容页，已全部生成")
        ' A daily site build moves on to the photo index.
        If makeType = "SiteDay" Then
            Call makeNextChannel("<br/>" & Fun.getRunTime() & "<br/>", 0, "?MakePhotoIndex/////SiteDay.html")
        End If
    End Sub
    Public Sub NewsArticle(id As String, des As String)
        Dim fn, isMake As String
        fn = "/" & Template.sitePath & "news/article/" & id & ".html"
        ' MakeFileSet "1" forces regeneration. Otherwise an article whose HTML file already exists
        ' is skipped.
        If Template.getAttr("MakeFileSet") = "1" Then
            isMake = true
        Else
            If Fun.isExistFile(fn) Then
                isMake = false
            Else
                isMake = true
            End If
        End If
        If isMake = true Then
            Template.requestArrey("news/article/" & id)
            Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.NewsTemplatePath)
            Template.createTextFile(Template.content,fn)
            Fun.echo("已生成内容页：<a href=""" & fn & """ target=""_blank"">" & fn & "</a><br/>")

            Dim imax As String
            Dim i As Integer
            ' The upper bound equals the number of "#p#" page markers. Two markers give imax 2, so
            ' pages 2 and 3 are generated under news/article/<id>/.
            imax = Ubound(Split(" " & des,"#p#"))
            If imax > 0 Then
                For i = 1 To imax
                    Template.requestArrey("news/article/" & id & "/" & (i + 1))
                    ' The page part of the file name comes from Template.Arr(3), read after
                    ' requestArrey has run for this page.
                    fn = "/" & Template.sitePath & "news/article/" & id & "/" & Template.Arr(3) & ".html"
                    Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.NewsTemplatePath)
                    Template.createTextFile(Template.content,fn,"")
                    Fun.echo("已生成内容页：<a href=""" & fn & """ target=""_blank"">" & fn & "</a><br/>")
                Next
            End If
        Else
            Fun.echo("跳过内容页：<a href=""" & fn & """ target=""_blank"">" & fn & "</a><br/>")
        End If

    End Sub
End Class
