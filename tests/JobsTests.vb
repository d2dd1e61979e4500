Imports Xunit

' The jobs of 004 space, 008 webhelper and 011 ads, run through the site with a manager's cookies.
<Collection("site")>
Public Class JobsTests
    ''' <summary>
    ''' This is the fixture shared with the other "site" classes, so each test keeps to its own ids
    ''' (101, 201, 301 and so on).
    ''' </summary>
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' Builds name:type:url:sort for each link matching the where clause; an empty type shows as ::
    ''' between the name and the URL.
    ''' </summary>
    Private Function Links(ByVal where As String) As String
        Return Site.Column("link", "cms_name||':'||cms_type||':'||cms_url||':'||cms_sort", where)
    End Function

    <Fact>
    Public Sub TemplateSpaceAddInsertsACategory()
        Assert.Equal(Site.Alert(), Site.Request("space", "TemplateSpaceAdd", "pre_name", "Hiking", "pre_enname", "hiking", "pre_upid", "0", "pre_sort", "4", "pre_description", "trails"))
        ' Space categories are stored with cms_type 10 and the fallback template names.
        Assert.Equal("Hiking|hiking|4|列表页.html|内容页.html|trails|10", Site.Scalar("select cms_name||'|'||cms_enname||'|'||cms_sort||'|'||cms_template||'|'||cms_subtemplate||'|'||cms_des||'|'||cms_type from cms_type where cms_enname='hiking'"))
    End Sub

    <Fact>
    Public Sub TemplateSpaceMoveSkipsTheTarget()
        Site.Execute("insert into cms_type(cms_id,cms_name,cms_type) values (101,'m1',10),(102,'m2',10),(103,'m3',10)")
        ' The target 101 is also in the list; it keeps upid 0 while 102 and 103 move under it.
        Assert.Equal(Site.Alert("已经成功移动分类!"), Site.Request("space", "TemplateSpaceMove", "pre_upid_to", "101", "pre_id", "101, 102,103"))
        Assert.Equal("0 101 101", Site.Column("type", "cms_upid", "cms_id between 101 and 103"))
    End Sub

    ' The page posts the ids and the ⒜-joined fields with a leading empty item.
    <Fact>
    Public Sub TemplateSpaceEditUpdatesEachPostedCategory()
        Site.Execute("insert into cms_type(cms_id,cms_name,cms_type,cms_sort) values (201,'e1',10,5),(202,'e2',10,6)")
        ' The sort field ⒜8⒜ gives 201 the sort 8 and leaves 202's sort empty.
        Assert.Equal(Site.Alert(), Site.Request("space", "TemplateSpaceEdit", "pre_id", "0,201,202", "pre_name", "⒜E1⒜E2", "pre_enname", "⒜e1⒜e2", "pre_sort", "⒜8⒜",
                                        "pre_template", "⒜⒜list.html", "pre_subtemplate", "⒜⒜", "pre_keyword", "⒜⒜", "pre_des", "⒜⒜", "pre_pic", "⒜⒜"))
        ' An empty sort is expected to become the highest other type-10 sort plus one; 202 is
        ' excluded because after the edit it already holds that new value.
        Dim maxSort = CLng(Site.Scalar("select max(cms_sort) from cms_type where cms_type=10 and cms_id<>202"))
        Assert.Equal("E1:8:列表页.html E2:" & (maxSort + 1) & ":list.html", Site.Column("type", "cms_name||':'||cms_sort||':'||cms_template", "cms_id in (201,202)"))
    End Sub

    <Fact>
    Public Sub GbookDelDeletesOneAListOrAll()
        Site.Execute("insert into cms_leaveword(cms_id) values (11),(12),(13),(14)")
        Assert.Equal(Site.Alert(), Site.Request("webhelper", "GbookDel/11"))
        ' The non-numeric x is passed over while 12 and 13 are still deleted.
        Assert.Equal(Site.Alert(), Site.Request("webhelper", "GbookDel", "pre_id", "12, x,13"))
        Assert.Equal("14", Site.Column("leaveword", "cms_id", "1=1"))
        Site.Request("webhelper", "GbookDel/all")
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_leaveword"))
    End Sub

    <Fact>
    Public Sub CommentDelDeletesOnlyReviewsOfItsKind()
        Site.Execute("delete from cms_review; insert into cms_review(cms_id,cms_type) values (1,0),(2,1),(3,2),(4,1),(5,2),(6,0)")
        ' The type codes match the content kinds: News 1, Product 2, Video 0. Review 3 is type 2,
        ' so the News delete leaves it.
        Assert.Equal(Site.Alert(), Site.Request("webhelper", "CommentDelNews/3"))
        Site.Request("webhelper", "CommentDelNews/2")
        Site.Request("webhelper", "CommentDelProduct", "pre_id", "3,4,5")
        Site.Request("webhelper", "CommentDelVideo/all")
        ' Traced: News deletes 2; Product deletes 3 and 5 but not 4 (type 1); Video/all deletes 1
        ' and 6. That leaves 4.
        Assert.Equal("4", Site.Column("review", "cms_id", "1=1"))
    End Sub

    <Fact>
    Public Sub AdsAddSaveStoresTheAdAndWritesItsScript()
        Dim script = "document.write(""<b>ad</b>"");"
        Assert.Equal(Site.Alert("添加成功！"), Site.Request("ads", "AdsAddSave", "pre_name", "Banner", "pre_enname", "banner", "pre_des", "top", "pre_content", script))
        ' The row holds the script HTML-encoded, while banner.js holds it raw.
        Assert.Equal("Banner|top|" & New MainClass.MainClass_Fun().encodeHtml(script), Site.Scalar("select cms_name||'|'||cms_des||'|'||cms_content from cms_ads where cms_enname='banner'"))
        Assert.Equal(script, File.ReadAllText(Site.TemplateFile("ads", "banner.js")))
        Assert.Equal("出错了！", Site.Request("ads", "AdsAddSave", "pre_name", "", "pre_enname", "nameless"))
        ' An empty name and an enname containing / are both refused, and neither leaves a row.
        Assert.Equal("出错了！", Site.Request("ads", "AdsAddSave", "pre_name", "x", "pre_enname", "a/b"))
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_ads where cms_name in ('','x')"))
    End Sub

    <Fact>
    Public Sub LinkAddSortsAfterTheLastOrFallsBackTo1()
        Site.Execute("delete from cms_link")
        ' The table is empty and no type is posted, so A gets sort 1 and an empty type.
        Assert.Equal(Site.Alert("添加成功"), Site.Request("ads", "LinkAdd", "pre_name", "A", "pre_url", "http://a", "pre_sort", ""))
        Site.Request("ads", "LinkAdd", "pre_name", "B", "pre_url", "http://b", "pre_type", "font", "pre_sort", "")
        ' B's empty sort becomes the last sort plus one, 2, but C's non-numeric x falls back to 1.
        Site.Request("ads", "LinkAdd", "pre_name", "C", "pre_url", "http://c", "pre_sort", "x")
        Assert.Equal("网站名称或网站地址不能为空！", Site.Request("ads", "LinkAdd", "pre_name", "D", "pre_url", ""))
        Assert.Equal("A::http://a:1 B:font:http://b:2 C::http://c:1", Links("1=1"))
    End Sub

    <Fact>
    Public Sub LinkEditSaveUpdatesTheLinkOrSaysWhatIsWrong()
        Site.Execute("insert into cms_link(cms_id,cms_name,cms_url,cms_sort) values (301,'old','http://old',3)")
        ' A non-numeric sort and an empty name each give their own message before anything is
        ' saved.
        Assert.Equal("排序必须为数字！", Site.Request("ads", "LinkEditSave/301", "pre_name", "new", "pre_url", "http://new", "pre_sort", "x"))
        Assert.Equal("网站名称或网站地址不能为空！", Site.Request("ads", "LinkEditSave/301", "pre_name", "", "pre_url", "http://new"))
        Assert.Equal(Site.Alert("修改成功"), Site.Request("ads", "LinkEditSave/301", "pre_name", "new", "pre_url", "http://new", "pre_type", "font", "pre_sort", "9"))
        Assert.Equal("new:font:http://new:9", Links("cms_id=301"))
    End Sub

    <Fact>
    Public Sub LinkEditAllUpdatesEachPostedLink()
        Site.Execute("insert into cms_link(cms_id,cms_name,cms_url,cms_sort) values (311,'a','http://a',1),(312,'b','http://b',2)")
        ' Each link's fields are posted with its id appended to the field name.
        Assert.Equal(Site.Alert(), Site.Request("ads", "LinkEditAll", "pre_id", "311, 312", "pre_name311", "A", "pre_url311", "http://A", "pre_sort311", "5",
                                        "pre_name312", "B", "pre_url312", "http://B", "pre_sort312", "6"))
        Assert.Equal("A::http://A:5 B::http://B:6", Links("cms_id in (311,312)"))
    End Sub

    <Fact>
    Public Sub LinkDelAndLinkDelAllDeleteTheirLinks()
        Site.Execute("insert into cms_link(cms_id,cms_name) values (321,'a'),(322,'b'),(323,'c'),(324,'d')")
        Assert.Equal(Site.Alert(), Site.Request("ads", "LinkDel/321"))
        Assert.Equal(Site.Alert(), Site.Request("ads", "LinkDelAll", "pre_id", "322, 323"))
        ' 324 survives with an empty type, an empty URL and sort 0; Substring(1) drops its
        ' one-letter name.
        Assert.Equal(":::0", Links("cms_id between 321 and 324").Substring(1))
    End Sub

    <Fact>
    Public Sub LinkHideTogglesTheHiddenMark()
        Site.Execute("insert into cms_link(cms_id,cms_name,cms_type) values (331,'a',''),(332,'b','fonthide'),(333,'c','font')")
        ' The cached admin list page must be deleted by a hide, or the list would stay stale.
        Dim cached = Path.Combine(Site.Root, "admin", "admin", "广告_友情链接管理.html")
        Directory.CreateDirectory(Path.GetDirectoryName(cached))
        File.WriteAllText(cached, "old list")
        ' The route gives id/current type.html: empty becomes fonthide, fonthide becomes font, and
        ' font becomes fonthide.
        Assert.Equal(Site.Alert(), Site.Request("ads", "LinkHide/331/.html"))
        Assert.False(File.Exists(cached))
        Site.Request("ads", "LinkHide/332/fonthide.html")
        Site.Request("ads", "LinkHide/333/font.html")
        Assert.Equal("fonthide font fonthide", Site.Column("link", "cms_type", "cms_id between 331 and 333"))
    End Sub

    <Fact>
    Public Sub LinkMoveToNextAndLastTakeTheNeighboursSort()
        ' The sorts start at 3, 5 and 9.
        Site.Execute("delete from cms_link; insert into cms_link(cms_id,cms_sort) values (341,3),(342,5),(343,9)")
        Assert.Equal(Site.Alert(), Site.Request("ads", "LinkMoveToLast/342"))
        Site.Request("ads", "LinkMoveToNext/341")
        Site.Request("ads", "LinkMoveToNext/343")
        ' Traced: 342 takes its lower neighbour's 3; 341, at 3, takes the next higher sort, 343's
        ' 9; 343, at 9, has no higher neighbour left and ends at 10.
        Assert.Equal("9 3 10", Site.Column("link", "cms_sort", "1=1"))
    End Sub
End Class
