Imports Xunit

' The static-page jobs of 003 make (and 010's render jobs) through the template engine, on a site of
' their own: the chains render every category in the database, so no other test's rows may be there.
<CollectionDefinition("make")>
Public Class MakeCollection
    Implements ICollectionFixture(Of Site)
End Class

''' <summary>
''' xUnit builds a new MakeTests for each test but hands every one the same Site from the make
''' collection, so the constructor runs before each test while the database it seeds is shared.
''' </summary>
<Collection("make")>
Public Class MakeTests
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
        ' Seeding happens once per Site: later constructions find category 901 and stop here, so a
        ' row that one test changes stays changed for the tests after it, and their order is not
        ' fixed.
        If CLng(site.Scalar("select count(*) from cms_type where cms_id=901")) > 0 Then Exit Sub
        ' The cms_type codes pair with channels as the tests below find their pages: 1 news, 5
        ' photo, 2 product, 0 video, 6 help and 7 topic. 902 is a child of 901, and 908 uses the
        ' default-named templates.
        site.Execute("insert into cms_type(cms_id,cms_name,cms_upid,cms_type,cms_template,cms_subtemplate,cms_des) values " &
            "(901,'国内',0,1,'新闻/列表页.html','新闻/内容页.html',''),(902,'体育',901,1,'新闻/列表页.html','新闻/内容页.html','')," &
            "(903,'风景',0,5,'图片/列表页.html','图片/内容页.html',''),(904,'手机',0,2,'商品/列表页.html','商品/内容页.html','')," &
            "(905,'电影',0,0,'视频/列表页.html','视频/内容页.html',''),(906,'购物指南',0,6,'帮助/列表页.html','','如何购物')," &
            "(907,'春节专题',0,7,'专题/列表页.html','','春节'),(908,'默认分类',0,5,'列表页.html','内容页.html','')")
        ' Row 3's cms_des is split on its #p# and #e# marks: the T1 part goes to
        ' news/article/3.html and the T2 part to 3/2.html, as the article test checks.
        site.Execute("insert into cms_news(cms_id,cms_name,cms_type,cms_des) values (1,'N1',901,'d1'),(2,'N2',901,'d2'),(3,'N3',901,'T1#e#P1#p#T2#e#P2'),(4,'N4',902,'d4')")
        site.Execute("insert into cms_photo(cms_id,cms_name,cms_type,cms_pic) values (1,'F1',903,'/f1.jpg'),(2,'F2',903,''),(3,'F3',908,'')")
        ' OldP is dated 30 days back so that the one-day run skips it; the other rows leave
        ' cms_datetime to the table.
        site.Execute("insert into cms_product(cms_id,cms_name,cms_type,cms_price) values (1,'P1',904,9.5),(2,'P2',904,1),(3,'P3',904,2);" &
            "insert into cms_product(cms_id,cms_name,cms_type,cms_datetime) values (4,'OldP',904,datetime('now','-30 days'))")
        site.Execute("insert into cms_video(cms_id,cms_name,cms_type,cms_playdata) values (1,'V1',905,'p1'),(2,'V2',905,'p2'),(3,'V3',905,'p3')")
    End Sub

    ''' <summary>
    ''' The parts are joined under Site.Root, so Page("news", "list", "901", "2.html") reads
    ''' news/list/901/2.html of the built site.
    ''' </summary>
    Private Function Page(ByVal ParamArray parts() As String) As String
        Return File.ReadAllText(Path.Combine({Site.Root}.Concat(parts).ToArray()))
    End Function

    ' Renders a custom page from the template given; the template is removed again, as the site chain renders every one.
    Private Function Custom(ByVal name As String, ByVal template As String) As String
        ' The template goes into the html/自定义 folder. As the assertions show, a name such as
        ' c_if.html is written out as the page c/if.html.
        Dim file = Site.TemplateFile("html", "自定义", name)
        IO.File.WriteAllText(file, template)
        Try
            Return Site.Request("make", "MakeGetCustomList/" & name & ".html")
        Finally
            IO.File.Delete(file)
        End Try
    End Function

    <Fact>
    Public Sub MakeIndexWritesTheHomePageWithTheLatestRows()
        ' The answer must start with the done message for /index.html, and the home page must link
        ' N3, the highest news id.
        Assert.StartsWith("首页(/index.html)生成完毕", Site.Request("make", "MakeIndex.html"))
        Assert.Contains("<a href=""/news/article/3.html"">N3</a>", Page("index.html"))
        Site.Request("make", "MakePhotoIndex.html")
        Assert.Contains("F2", Page("photo", "index.html"))
        ' The forum index is the last step of its run: it does not load itself again.
        Dim club = Site.Request("make", "MakeClubIndex/////site.html")
        Assert.StartsWith("首页(/club/index.html)生成完毕", club)
        ' With no location.href in the answer, the forum index sends the browser to no further
        ' step.
        Assert.DoesNotContain("location.href", club)
    End Sub

    ' A page limit of 10 lets the runs go on past page 1 (it was compared with the page as text).
    <Fact>
    Public Sub AllChannelRunsReadThePageLimitAsANumber()
        ' Category 904 holds four products, so a link to its list page 2 shows that the run wrote
        ' past page 1 under the limit of 10.
        Assert.Contains("/product/list/904/2.html'", Site.Chain("make", "MakeProductAllChannel/1/1/904/10.html"))
        ' Photo 903 has only two seeded rows. Two more give it a second page, and Finally removes
        ' them so other tests see the seeded count.
        Site.Execute("insert into cms_photo(cms_id,cms_name,cms_type) values (91,'F91',903),(92,'F92',903)")
        Try
            Assert.Contains("/photo/list/903/2.html'", Site.Chain("make", "MakePhotoAllChannel/1/1/903/10.html"))
        Finally
            Site.Execute("delete from cms_photo where cms_id in (91,92)")
        End Try
    End Sub

    <Fact>
    Public Sub MakeNewsAllChannelWritesEveryPageOfEachCategory()
        ' Category 901's three rows fill two list pages, with N2 on 901.html and N3 on 901/2.html,
        ' while the child 902 gets its own list with N4.
        Assert.EndsWith("已完成", Site.Chain("make", "MakeNewsAllChannel/1/1/901.html"))
        Assert.Contains("N2", Page("news", "list", "901.html"))
        Assert.DoesNotContain("N3", Page("news", "list", "901.html"))
        Assert.Contains("N3", Page("news", "list", "901", "2.html"))
        Assert.Contains("N4", Page("news", "list", "902.html"))
        ' Category 0 is refused with the choose-a-category message, answered by the first request
        ' alone.
        Assert.Equal("请选择新闻分类", Site.Request("make", "MakeNewsAllChannel/1/1/0/2.html"))
    End Sub

    <Fact>
    Public Sub MakeNewsAllArticleWritesTheArticlesAndTheirParts()
        Assert.EndsWith("已完成", Site.Chain("make", "MakeNewsAllArticle/1/902.html"))
        Assert.Contains("<h1>N4</h1>", Page("news", "article", "4.html"))
        Site.Chain("make", "MakeNewsAllArticle/1/901.html")
        Assert.Contains("<h2>T1</h2>" & vbLf & "<div>P1</div>", Page("news", "article", "3.html"))
        Assert.Contains("<h2>T2</h2>" & vbLf & "<div>P2</div>", Page("news", "article", "3", "2.html"))
        ' A category of x is refused with the same message as 0.
        Assert.Equal("请选择新闻分类", Site.Request("make", "MakeNewsAllArticle/1/x.html"))
    End Sub

    <Fact>
    Public Sub MakeProductDaysViewWritesOnlyRecentArticles()
        ' Only rows within one day get pages: 9.5 is written as 9.50, and OldP, 30 days old, gets
        ' no file.
        Assert.Contains("1日内内容页，已全部生成", Site.Request("make", "MakeProductDaysView/1.html"))
        Assert.Contains("<p>价格：9.50</p>", Page("product", "article", "1.html"))
        Assert.False(File.Exists(Path.Combine(Site.Root, "product", "article", "4.html")))
    End Sub

    ' Before its page is written, each photo gets the 116x86 thumbnails of its pictures.
    <Fact>
    Public Sub MakePhotoAllArticleWritesThePagesAndThePhotosThumbnails()
        ' 58x43 is half of 116x86 on both sides, so the thumbnail is the picture scaled up with
        ' its shape kept.
        Using b As New Drawing.Bitmap(58, 43)
            b.Save(Directory.CreateDirectory(Site.TemplateFile("images")).FullName & "/p2.png", Drawing.Imaging.ImageFormat.Png)
        End Using
        ' The thumbnail folder joins the year and month of cms_datetime with the size, and the
        ' file name begins with the photo id.
        Site.Execute("update cms_photo set cms_pic='p2.png',cms_datetime='2024-07-01 10:00:00' where cms_id=2")
        Assert.EndsWith("已完成", Site.Chain("make", "MakePhotoAllArticle/1/903.html"))
        Assert.Contains("F2", Page("photo", "article", "2.html"))
        Using thumb = Drawing.Image.FromFile(Site.TemplateFile("images", "photo", "202407_116x86", "2_1_1.jpg"))
            Assert.Equal("116x86", thumb.Width & "x" & thumb.Height)
        End Using
    End Sub

    <Fact>
    Public Sub VideoMakeSelectedAndRadioWriteTheArticleAndPlayPages()
        ' The pre_id value "1, x,2" mixes spaces and a non-number, yet pages 1 and 2 are still
        ' written; the radio job then adds the play page of video 3.
        Site.Request("make", "VideoMakeSelected", "pre_id", "1, x,2")
        Site.Request("make", "VideoMakeRadio/3.html")
        Assert.Contains("<h1>V2</h1>", Page("video", "article", "2.html"))
        Assert.Contains("<div>p3</div>", Page("video", "play", "3.html"))
        Assert.True(File.Exists(Path.Combine(Site.Root, "video", "play", "1.html")))
    End Sub

    <Fact>
    Public Sub MakeHelpAndTopicWriteTheCategoryPages()
        ' The help page takes the category's cms_des, and the topic chain then renders 907 with
        ' its name.
        Assert.StartsWith("帮助页(/help/list/906.html)生成完毕", Site.Request("make", "MakeHelp/906.html"))
        Assert.Contains("<div>如何购物</div>", Page("help", "list", "906.html"))
        Assert.EndsWith("已完成", Site.Chain("make", "MakeTopicAllChannel.html"))
        Assert.Contains("<h1>春节专题</h1>", Page("topic", "list", "907.html"))
    End Sub

    <Fact>
    Public Sub MakeGetCustomListWritesThePageTheNameGives()
        ' The route's own .html is taken off, leaving about.html as the template name and
        ' /about.html as the page.
        Assert.StartsWith("自定义页(/about.html)生成完毕", Site.Request("make", "MakeGetCustomList/about.html.html"))
        Assert.Contains("<p>Site</p>", Page("about.html"))
        ' A name that holds .. is refused with the choose-a-template message.
        Assert.Equal("请选择自定义页模板", Site.Request("make", "MakeGetCustomList/.._x.html.html"))
    End Sub

    <Fact>
    Public Sub MakeGoogleWritesTheSitemapOfATable()
        ' Only the video table's sitemap is built, and its loc entries are absolute addresses of
        ' the article pages.
        Assert.Contains("/inc/xml/google_video1.xml 生成完毕", Site.Chain("make", "MakeGoogle/video.html"))
        Assert.Contains("<loc>http://127.0.0.1/video/article/3.html</loc>", Page("inc", "xml", "google_video1.xml"))
    End Sub

    ' Both chains run every step to their end message; the default-named templates render too.
    <Fact>
    Public Sub SiteAndSiteDayChainsRunToTheEnd()
        ' The local site hides the field, so the field is reached through Me.Site in this test.
        Dim site = Me.Site.Chain("make", "MakeIndex/////site.html")
        Assert.Contains("自定义页已全部生成完毕。", site)
        Assert.Contains("全站生成已结束", site)
        ' F3 sits in 908, whose templates have the default names, so its article and list pages
        ' show that those templates render.
        Assert.Contains("<h1>F3</h1>", Page("photo", "article", "3.html"))
        Assert.Contains("<a href=""/photo/article/3.html"">F3</a>", Page("photo", "list", "908.html"))
        Dim day = Me.Site.Chain("make", "MakeIndex/////SiteDay.html")
        ' The day run keeps its SiteDay mode from step to step: the answer shows the photo index
        ' step addressed with it.
        Assert.Contains("?MakePhotoIndex/////SiteDay.html", day)
        Assert.EndsWith("1日内内容页，已全部生成", day)
    End Sub

    ' 010 content renders through make's article Subs.
    <Fact>
    Public Sub ContentNewsAndProductRenderJobsWriteTheirPages()
        ' The page is removed first, so the assertion proves that this request wrote it and not an
        ' earlier test.
        If File.Exists(Path.Combine(Site.Root, "news", "article", "3", "2.html")) Then File.Delete(Path.Combine(Site.Root, "news", "article", "3", "2.html"))
        Site.Request("content", "NewsMakeRadio/3.html")
        Assert.Contains("<div>P2</div>", Page("news", "article", "3", "2.html"))
        Site.Request("content", "ProductMakeSelected", "pre_id", "2, 3")
        Assert.Contains("<h1>P3</h1>", Page("product", "article", "3.html"))
    End Sub

    <Fact>
    Public Sub ConditionsAndSelfLabelsAreEvaluated()
        ' mark's content holds <, > and &, which the code="en" field below has to escape.
        Site.Execute("insert into cms_selflabel(cms_name,cms_content) values ('greet','hello'),('mark','<i>&</i>')")
        ' Worked through: 1+1==3 fails, the siteName comparison holds and gives b, and
        ' {self:greet} gives hello. The next block has no true branch and no else, so it gives
        ' nothing, and the last block, whose elseif lacks its }, gives nothing too.
        Custom("c_if.html", "{if:1+1==3}a{elseif:""{taldebex:val(siteName)}""==""Site""}b{else}c{end if}{self:greet}{if:1==2}c{elseif:1==3}d{end if}{if:1==2}e{elseif:1==3{end if}")
        Assert.Equal("bhello", Page("c", "if.html"))
        ' A broken expression makes the answer the error message with the expression text.
        Assert.Equal("运算JS字符串出错：1+", Custom("c_bad.html", "{if:1+}a{end if}"))
        ' A prefixed (2if:) in a list's attribute, and a field with code="en".
        Custom("c_attr.html", "{taldebex:newslist size=""1"" where="" where {pre}id=(2if:1==2)2(2end if)(if:1==1)(if:2==2)1(end if)(end if)""}[newslist:name]{/taldebex:newslist}" &
            "{taldebex:selflabellist size=""1"" where="" where {pre}name='mark'""}[selflabellist:content code=""en""]{/taldebex:selflabellist}")
        ' The where attribute reduces to id=1, because the false (2if:) drops its 2 and the nested
        ' (if:) pair keeps 1, so the list shows N1. code="en" then turns mark's tags and & into
        ' entities.
        Assert.Equal("N1&lt;i&gt;&amp;&lt;/i&gt;", Page("c", "attr.html"))
    End Sub

    <Fact>
    Public Sub CachedRunsGiveTheSamePages()
        ' SetConfig returns the settings text it replaced, and Finally writes that text back for
        ' the other tests.
        Dim settings = Site.SetConfig("cacheStart", "1")
        Site.Execute("insert into cms_selflabel(cms_name,cms_content) values ('cached','hi')")
        Try
            ' The first pass runs with an empty cache and the second with it filled, and both must
            ' give the same page.
            For i = 1 To 2
                Custom("c_cache.html", "{self:cached}{taldebex:newslist size=""1"" where="" where {pre}id=1""}[newslist:name]{/taldebex:newslist}")
                Assert.Equal("hiN1", Page("c", "cache.html"))
            Next
        Finally
            File.WriteAllText(Site.ConfigFile, settings)
        End Try
    End Sub

    <Fact>
    Public Sub MissingTemplatesAreReported()
        ' The message may land in the answer or in the written page, so both are joined before the
        ' check.
        Assert.Contains("模板不存在：/template/default/html/none.html", Custom("c_load.html", "{rendie:load none.html}") & Page("c", "load.html"))
        ' A load tag without "}" and a template that loads itself stay as text.
        Custom("c_open.html", "x{rendie:load none.html")
        Custom("c_self.html", "{rendie:load 自定义/c_self.html}")
        Assert.Equal("x{rendie:load none.html {rendie:load 自定义/c_self.html}", Page("c", "open.html") & " " & Page("c", "self.html"))
        ' Category 990 is a product channel whose template is missing. The all-channel run reports
        ' it, and Finally removes the row.
        Site.Execute("insert into cms_type(cms_id,cms_name,cms_type,cms_template) values (990,'x',2,'none.html')")
        Try
            Assert.Contains("加载文件不存在", Site.Request("make", "MakeProductAllChannel/1/1/990.html"))
        Finally
            Site.Execute("delete from cms_type where cms_id=990")
        End Try
    End Sub

    ' With no custom page left in the folder, the run still ends as done.
    <Fact>
    Public Sub MakeAllCustomListEndsWithAnEmptyFolder()
        Dim about = Site.TemplateFile("html", "自定义", "about.html")
        ' about.html is moved outside the template folder and moved back in Finally, because other
        ' tests render it.
        File.Move(about, Path.Combine(Site.Root, "about.bak"))
        Try
            Assert.Equal("自定义页已全部生成完毕。", Site.Request("make", "MakeAllCustomList.html"))
        Finally
            File.Move(Path.Combine(Site.Root, "about.bak"), about)
        End Try
    End Sub
End Class
