Imports Xunit

' The jobs of 010 content (categories, content records, kbprice), run through the site with a
' manager's cookies. Category actions share one path across kinds, so each is tried on one kind.
<Collection("site")>
Public Class ContentTests
    ''' <summary>
    ''' xUnit passes in the fixture for the "site" collection, so every test here works on the same
    ''' site and database; each test inserts its own id range (51001, 52005, 53011 and so on) to
    ''' keep its rows apart from the others.
    ''' </summary>
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    ' Every module's category add runs admin_Global's InsertTypeAdd: its refusal of a nameless category is tried here only.
    <Fact>
    Public Sub TemplateAddStoresEachKindsCodeAndRefusesAMissingName()
        ' Every kind gets the same fields. The name carries an apostrophe, so the category add
        ' must store a quote intact. The "content" prefix on pre_enname lets the next check find
        ' all seven rows with one like pattern.
        For Each kind In {"Video", "News", "Product", "Photo", "Help", "Topic", "Brand"}
            Assert.Equal(Site.Alert(), Site.Request("content", "Template" & kind & "Add", "pre_name", kind & "'s", "pre_enname", "content" & kind, "pre_sort", "3", "pre_description", "d"))
        Next
        ' The expected string pairs each name with the cms_type its Template…Add action wrote:
        ' Video 0, News 1, Product 2, Photo 5, Help 6, Topic 7, Brand 9.
        Assert.Equal("Video's:0 News's:1 Product's:2 Photo's:5 Help's:6 Topic's:7 Brand's:9", Site.Column("type", "cms_name||':'||cms_type", "cms_enname like 'content%'"))
        ' No template fields were posted, so the two template columns hold the fallback names
        ' given in the expected string, while sort 3 and description d come straight from the
        ' post.
        Assert.Equal("3:d:列表页.html:内容页.html", Site.Scalar("select cms_sort||':'||cms_des||':'||cms_template||':'||cms_subtemplate from cms_type where cms_enname='contentNews'"))
        ' A post with an empty pre_name must yield the alert carrying this message.
        Assert.Equal(Site.Alert("信息填写不完整，请检查"), Site.Request("content", "TemplateNewsAdd", "pre_name", "", "pre_enname", "addNone"))
        ' The count is compared as 0L because a Long is expected back, not an Integer.
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_type where cms_enname='addNone'"))
    End Sub

    ' The page posts the ids and the ⒜-joined fields with a leading empty item.
    <Fact>
    Public Sub TemplateEditHideAndNoHideChangeThePostedCategories()
        ' These are two News categories (cms_type 1) whose sorts 5 and 6 the edit overwrites.
        Site.Execute("insert into cms_type(cms_id,cms_name,cms_type,cms_sort) values (51001,'a',1,5),(51002,'b',1,6)")
        ' The leading 0 in pre_id lines up with the empty first item of every ⒜-joined field, so
        ' item i of each field goes to id i. The space before 51002 checks that the ids are
        ' trimmed.
        Assert.Equal(Site.Alert(), Site.Request("content", "TemplateNewsEdit", "pre_id", "0,51001, 51002", "pre_name", "⒜A⒜B", "pre_enname", "⒜a⒜b", "pre_sort", "⒜8⒜9",
                                        "pre_template", "⒜⒜l.html", "pre_subtemplate", "⒜⒜", "pre_keyword", "⒜k⒜", "pre_des", "⒜⒜", "pre_pic", "⒜⒜p.jpg"))
        ' Traced: 51001 gets A, sort 8, an empty template that falls back to the default name,
        ' keyword k and an empty pic. 51002 gets B, 9, l.html, an empty keyword and p.jpg. So only
        ' an empty template falls back; the other empty fields are stored empty.
        Assert.Equal("A:8:列表页.html:k: B:9:l.html::p.jpg", Site.Column("type", "cms_name||':'||cms_sort||':'||cms_template||':'||cms_keyword||':'||cms_pic", "cms_id in (51001,51002)"))
        ' Hide takes a posted list, while NoHide takes one id on the route; afterwards only 51001
        ' stays hidden, giving "1 0".
        Assert.Equal(Site.Alert(), Site.Request("content", "TemplateNewsHide", "pre_id", "51001, 51002"))
        Assert.Equal(Site.Alert(), Site.Request("content", "TemplateNewsNoHide/51002"))
        Assert.Equal("1 0", Site.Column("type", "cms_hide", "cms_id in (51001,51002)"))
    End Sub

    <Fact>
    Public Sub TemplateMoveSkipsTheTargetAndRefusesAnEmptyList()
        ' These are three top-level Topic categories (cms_type 7).
        Site.Execute("insert into cms_type(cms_id,cms_type) values (52005,7),(52006,7),(52007,7)")
        ' The target 52005 is also in the list; it must be skipped rather than made its own
        ' parent.
        Assert.Equal(Site.Alert("已经成功移动分类！"), Site.Request("content", "TemplateTopicMove", "pre_upid_to", "52005", "pre_id", "52005, 52006,52007"))
        ' The upids come out as 0, 52005, 52005: the target keeps 0 and the other two move under
        ' it.
        Assert.Equal("0 52005 52005", Site.Column("type", "cms_upid", "cms_id between 52005 and 52007"))
        ' An empty list returns the bare message rather than a Site.Alert wrapper.
        Assert.Equal("请选择需要移动的分类", Site.Request("content", "TemplateTopicMove", "pre_upid_to", "52005", "pre_id", ""))
    End Sub

    ' Photo uses the module's DeleteTypeDelall, TemplateProductDelall admin_Global's.
    <Fact>
    Public Sub TemplateDelAndDelAllKeepACategoryThatHasChildren()
        ' For Photo (5), 53011 has child 53012 and 53013 is childless. For Product (2), 53014 has
        ' child 53015 and 53016 is childless.
        Site.Execute("insert into cms_type(cms_id,cms_type,cms_upid) values (53011,5,0),(53012,5,53011),(53013,5,0),(53014,2,0),(53015,2,53014),(53016,2,0)")
        ' One refusal alert for 53011 followed by the success alert shows that the list goes on
        ' after a refusal, so 53013 is still deleted.
        Assert.Equal(Site.Alert("请先删除该分类的子类") & Site.Alert(), Site.Request("content", "TemplatePhotoDelAll", "pre_id", "53011, 53013"))
        ' The child is deleted by route id; its parent 53011 is not deleted again by this call.
        Assert.Equal(Site.Alert(), Site.Request("content", "TemplatePhotoDel/53012"))
        ' The same holds for Product through the differently spelled Delall: 53016 is deleted and
        ' 53014 is kept.
        Assert.Equal(Site.Alert("请先删除该分类的子类") & Site.Alert(), Site.Request("content", "TemplateProductDelall", "pre_id", "53014, 53016"))
        ' The rows left are 53011 (kept though its child is now gone), plus 53014 and its child
        ' 53015.
        Assert.Equal("53011 53014 53015", Site.Column("type", "cms_id", "cms_id between 53011 and 53016"))
    End Sub

    ' The left category is a child, so getTypePath walks up to its parent.
    <Fact>
    Public Sub TemplateMergeMovesTheRecordsOfEachKind()
        ' 54021 is a child of 54020 and 54022 is a second top-level category; all three are reused
        ' for every record table below.
        Site.Execute("insert into cms_type(cms_id,cms_type,cms_upid,cms_enname) values (54020,1,0,'top'),(54021,1,54020,'sub'),(54022,1,0,'new')")
        For Each kind In {"News", "Product", "Video", "Photo"}
            ' Two records sit in the child category and one in its parent.
            Site.Execute("insert into cms_" & kind & "(cms_name,cms_type) values ('merge',54021),('merge',54021),('stay',54020)")
            Assert.Equal(Site.Alert(), Site.Request("content", "Template" & kind & "Merge", "leftSelect", "54021", "rightSelect", "54022"))
            ' Only the two records of 54021 move to 54022; the parent's record stays at 54020, so
            ' walking up to the parent does not pull its records along.
            Assert.Equal("merge:54022 merge:54022 stay:54020", Site.Column(kind, "cms_name||':'||cms_type", "cms_name in ('merge','stay')"))
        Next
        ' An empty rightSelect returns the bare message.
        Assert.Equal("请选择分类", Site.Request("content", "TemplateNewsMerge", "leftSelect", "54020", "rightSelect", ""))
    End Sub

    ' pic<n>/W<n>/H<n> for each posted picture group; the reader splits on [taldebex:1..3]. A number may
    ' carry a thousands separator, in every save (it broke the SQL).
    <Fact>
    Public Sub NewsSaveAddsAndEditsAnArticle()
        ' 55031 is visible; 55032 is hidden (cms_hide 1) and is the target of the later edit.
        Site.Execute("insert into cms_type(cms_id,cms_type,cms_hide) values (55031,1,0),(55032,1,1)")
        ' picid 1,2 names two picture groups: pic1 holds two pictures with matching W1/H1 lists,
        ' and pic2 holds one. bgcolor gives one colour per group, and pre_hit carries a thousands
        ' separator.
        Assert.Equal(Site.Alert("添加成功"), Site.Request("content", "NewsSave/add", "pre_name", "Tom's day", "pre_content", "<p>It's</p>", "pre_type", "55031", "pre_enname", "toms", "pre_hit", "1,000",
                                                   "picid", "1,2", "pic1", "a.jpg,b.jpg", "W1", "100,200", "H1", "50,60", "pic2", "c.jpg", "W2", "3", "H2", "4", "bgcolor", "red,blue", "pre_note", "1,3"))
        ' Traced: hit 1,000 is stored as 1000; the letter t is the first letter of pre_enname
        ' toms; notes 1,3 are stored as 5. Each picture is name[1]colour[1]width[1]height[2] and
        ' each group ends in [3], so group 1's red repeats on both of its pictures.
        Assert.Equal("1000:t:55031:<p>It's</p>:5:a.jpg[taldebex:1]red[taldebex:1]100[taldebex:1]50[taldebex:2]b.jpg[taldebex:1]red[taldebex:1]200[taldebex:1]60[taldebex:2][taldebex:3]" &
                     "c.jpg[taldebex:1]blue[taldebex:1]3[taldebex:1]4[taldebex:2][taldebex:3]", Site.Column("news", "cms_hit||':'||cms_letter||':'||cms_type||':'||cms_des||':'||cms_note||':'||cms_pic", "cms_name='Tom''s day'"))
        ' The quote in the name is doubled inside the SQL literal.
        Dim id = Site.Scalar("select cms_id from cms_news where cms_name='Tom''s day'")
        ' A hidden category once made the edit throw.
        Assert.Equal(Site.Alert("保存成功"), Site.Request("content", "NewsSave/edit", "pre_id", CStr(id), "pre_name", "Ann's day", "pre_type", "55032", "picid", ""))
        Assert.Equal("Ann's day:55032", Site.Column("news", "cms_name||':'||cms_type", "cms_id=" & CStr(id)))
        ' An empty pre_type is refused with the bare message.
        Assert.Equal("请选择分类", Site.Request("content", "NewsSave/add", "pre_name", "none", "pre_type", ""))
    End Sub

    <Fact>
    Public Sub PhotoSaveAddsAndEditsAnAlbum()
        Assert.Equal(Site.Alert("添加成功"), Site.Request("content", "PhotoSave/add", "pre_name", "Tom's album", "pre_content", "It's", "pre_type", "1041", "pre_enname", "album",
                                                   "picid", "1", "pic1", "a.jpg,b.jpg", "W1", "10,20", "H1", "5,6", "bgcolor", "red"))
        ' The letter a comes from pre_enname album, as t came from toms for News; the single
        ' colour red repeats on both pictures of the group.
        Assert.Equal("a:1041:It's:a.jpg[taldebex:1]red[taldebex:1]10[taldebex:1]5[taldebex:2]b.jpg[taldebex:1]red[taldebex:1]20[taldebex:1]6[taldebex:2][taldebex:3]",
                     Site.Column("photo", "cms_letter||':'||cms_type||':'||cms_des||':'||cms_pic", "cms_name='Tom''s album'"))
        Dim id = CStr(Site.Scalar("select cms_id from cms_photo where cms_name='Tom''s album'"))
        ' The edit posts a separated hit and an empty bgcolor.
        Assert.Equal(Site.Alert("保存成功"), Site.Request("content", "PhotoSave/edit", "pre_id", id, "pre_name", "Ann's album", "pre_type", "1042", "pre_hit", "2,000", "picid", "1", "pic1", "c.jpg", "W1", "1", "H1", "2", "bgcolor", ""))
        ' The empty colour leaves an empty slot, c.jpg[1][1]1[1]2, and 2,000 is stored as 2000.
        Assert.Equal("Ann's album:1042:2000:c.jpg[taldebex:1][taldebex:1]1[taldebex:1]2[taldebex:2][taldebex:3]", Site.Column("photo", "cms_name||':'||cms_type||':'||cms_hit||':'||cms_pic", "cms_id=" & id))
    End Sub

    ' Several sources come as one ','-joined field each; each address line becomes one episode (it was three).
    <Fact>
    Public Sub VideoSaveStoresEachPlaySourceAndTheDownloads()
        ' pre_playfrom and pre_playurl are each posted twice and pair up by position. The first
        ' URL field holds two CRLF-separated lines, so that source gets two episodes.
        Assert.Equal(Site.Alert("添加成功"), Site.Request("content", "VideoSave/add", "pre_name", "Tom's film", "pre_des", "It's", "pre_hit", "3,000", "pre_type", "1043", "picid", "1", "pic1", "a.jpg", "W1", "1", "H1", "2", "bgcolor", "red",
                                                   "pre_playfrom", "优酷", "pre_playfrom", "FLV", "pre_playurl", "u1" & vbCrLf & "u2", "pre_playurl", "f1", "pre_downfrom", "FLV", "pre_downurl", "d1"))
        ' Each episode is stored as label$url$code and episodes are joined by ##. A source's name
        ' is joined to its episodes by $$, and sources are joined by $$$. The download data is
        ' joined the same way, FLV$$d1.
        Assert.Equal("3000:It's:a.jpg[taldebex:1]red[taldebex:1]1[taldebex:1]2[taldebex:2][taldebex:3]:优酷$$第1集$u1$youku##第2集$u2$youku$$$FLV$$第1集$f1$flv:FLV$$d1",
                     Site.Column("video", "cms_hit||':'||cms_des||':'||cms_pic||':'||cms_playdata||':'||cms_downdata", "cms_name='Tom''s film'"))
        ' Two sources with only one URL field are refused with this message.
        Assert.Equal("来源或者地址没有填写完整", Site.Request("content", "VideoSave/add", "pre_name", "none", "pre_type", "1043", "picid", "", "pre_playfrom", "FLV", "pre_playfrom", "SWF", "pre_playurl", "f1"))
        ' The refused add must leave no cms_video row.
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_video where cms_name='none'"))
    End Sub

    ' On edit, KBProList "id|price,..." updates an existing bundle link and adds a new one.
    <Fact>
    Public Sub ProductSaveAddsAndEditsAProductWithItsBundles()
        ' The task id is read from LimitBuyTaskID followed by the IsLimitbuy value, so
        ' LimitBuyTaskID2 supplies 8.
        Assert.Equal("商品添加成功！", Site.Request("content", "ProductSave/add", "pre_name", "Tom's lamp", "pre_attribute", "It's red", "pre_type", "1051", "pre_price", "9.5", "Property", "a, b", "IsLimitbuy", "2", "LimitBuyTaskID2", "8", "Price_Market", "1,200.5"))
        ' Property a, b is stored as a,b without the space, and Price_Market 1,200.5 is stored as
        ' 1200.5.
        Assert.Equal("It's red:1051:9.5:a,b:2:8:1200.5", Site.Column("product", "cms_attribute||':'||cms_type||':'||cms_price||':'||cms_Property||':'||cms_IsLimitbuy||':'||cms_LimitBuyTaskID||':'||cms_PriceMarket", "cms_name='Tom''s lamp'"))
        Dim id = CStr(Site.Scalar("select cms_id from cms_product where cms_name='Tom''s lamp'"))
        ' This sets up an existing bundle link to 1061 at price 1.
        Site.Execute("insert into cms_ShopBundleSale(cms_ProID,cms_KBProID,cms_KBPrice) values (" & id & ",1061,1)")
        ' Each KBProList item is id|price.
        Assert.Equal("商品修改成功！", Site.Request("content", "ProductSave/edit", "pre_id", id, "pre_name", "Ann's lamp", "pre_type", "1052", "KBProList", "1061|2.5, 1062|3", "pre_SaleNum", "1,000"))
        Assert.Equal("Ann's lamp:1052:1000", Site.Column("product", "cms_name||':'||cms_type||':'||cms_SaleNum", "cms_id=" & id))
        ' 1061's price changes from 1 to 2.5 and 1062 is added at 3; the expected 3.0 shows how
        ' the stored price reads back.
        Assert.Equal("1061:2.5 1062:3.0", Site.Column("ShopBundleSale", "cms_KBProID||':'||cms_KBPrice", "cms_ProID=" & id))
        ' A non-numeric pre_type is refused like an empty one.
        Assert.Equal("请选择分类", Site.Request("content", "ProductSave/add", "pre_name", "none", "pre_type", "x"))
    End Sub

    <Fact>
    Public Sub SetTypeMovesTheSelectedRecordsOrSaysWhatIsMissing()
        For Each kind In {"News", "Photo", "Video", "Product"}
            ' Every table gets three records in category 1.
            Site.Execute("insert into cms_" & kind & "(cms_id,cms_name,cms_type) values (61101,'s',1),(61102,'s',1),(61103,'s',1)")
            Assert.Equal(Site.Alert(), Site.Request("content", kind & "SetType", "pre_id", "61101, 61103", "movetype", "1109"))
            ' Only the two posted ids move to 1109; 61102 stays in 1.
            Assert.Equal("1109 1 1109", Site.Column(kind, "cms_type", "cms_id between 61101 and 61103"))
            Assert.Equal("请选择需要移动分类的数据", Site.Request("content", kind & "SetType", "pre_id", "", "movetype", "1109"))
        Next
        ' An empty target and a non-numeric target give two different messages.
        Assert.Equal("请选择需要移动到的分类", Site.Request("content", "NewsSetType", "pre_id", "61102", "movetype", ""))
        Assert.Equal("分类或数据ID格式不正确", Site.Request("content", "VideoSetType", "pre_id", "61102", "movetype", "x"))
    End Sub

    ' Each kind by a posted list and by the route; ProductRecycle/ProductDelAll name the subs the other way round.
    <Fact>
    Public Sub RecycleHidesAndDelDeletesTheSelectedRecords()
        ' Each entry is table:recycle action:delete action, split on ':'.
        For Each job In {"News:NewsRecycle:NewsDelAll", "Photo:PhotoRecycle:PhotoDel", "Video:VideoRecycle:VideoDel", "Product:ProductRecycle:ProductDelAll"}
            Dim p = job.Split(":"c)
            Site.Execute("insert into cms_" & p(0) & "(cms_id,cms_name) values (62201,'r'),(62202,'r'),(62203,'r'),(62204,'r')")
            ' The list form and the route form each set cms_recycle to 1; 62204 is left untouched
            ' as 0.
            Assert.Equal(Site.Alert(), Site.Request("content", p(1), "pre_id", "62201, 62202"))
            Assert.Equal(Site.Alert(), Site.Request("content", p(1) & "/62203"))
            Assert.Equal("1 1 1 0", Site.Column(p(0), "cms_recycle", "cms_id between 62201 and 62204"))
            Assert.Equal(Site.Alert(), Site.Request("content", p(2), "pre_id", "62201, 62202"))
            Assert.Equal(Site.Alert(), Site.Request("content", p(2) & "/62204"))
            ' The list deletes 62201 and 62202 and the route deletes 62204, so only the recycled
            ' 62203 survives.
            Assert.Equal("62203", Site.Column(p(0), "cms_id", "cms_id between 62201 and 62204"))
        Next
    End Sub

    ' newsRunMode and RunMode are "static": news, product and photo post the restored ids on to their page
    ' generator; product and photo pages follow RunMode, not the news mode.
    <Fact>
    Public Sub RestoreBringsRecordsBackAndPostsThemToTheGenerator()
        ' {0} is the generator address and {1} is the restored ids with the spaces taken out.
        Dim form = "数据还原成功,准备重新生成....<form action=""{0}"" id=""makehtml"" method=""post""><input type=""hidden"" name=""pre_id"" value=""{1}""><input type=""hidden"" name=""REFERER"" value=""http://127.0.0.1/admin/list.html""></form>"
        For Each kind In {"News", "Photo", "Video", "Product"}
            Site.Execute("insert into cms_" & kind & "(cms_id,cms_name,cms_recycle) values (63301,'r',1),(63302,'r',1),(63303,'r',1)")
        Next
        Assert.StartsWith(String.Format(form, "?NewsMakeSelected.html", "63301,63302"), Site.Request("content", "NewsRestore", "pre_id", "63301, 63302"))
        Assert.StartsWith(String.Format(form, "?ProductMakeSelected.html", "63301,63302"), Site.Request("content", "ProductRestore", "pre_id", "63301, 63302"))
        ' A single restored photo goes to admin_make.aspx instead of a MakeSelected page.
        Assert.StartsWith(String.Format(form, "admin_make.aspx?MakePhotoAllArticle.html", "63303"), Site.Request("content", "PhotoRestore/63303"))
        ' Video has no generator post; it only alerts.
        Assert.Equal(Site.Alert(), Site.Request("content", "VideoRestore/63302"))
        ' The columns are read in the order News, Photo, Video, Product, and each group of three
        ' shows which ids the calls above restored to 0.
        Assert.Equal("0 0 1 1 1 0 1 0 1 0 0 1", Site.Column("News", "cms_recycle", "cms_id between 63301 and 63303") & " " & Site.Column("Photo", "cms_recycle", "cms_id between 63301 and 63303") & " " &
                     Site.Column("Video", "cms_recycle", "cms_id between 63301 and 63303") & " " & Site.Column("Product", "cms_recycle", "cms_id between 63301 and 63303"))
        ' SetConfig hands back the earlier settings text, which Finally writes back so later tests
        ' see the earlier run mode again.
        Dim settings = Site.SetConfig("RunMode", "dynamic")
        Try
            ' In dynamic mode the product and photo restores give plain alerts instead of
            ' generator forms.
            Assert.Equal(Site.Alert() & Site.Alert(), Site.Request("content", "ProductRestore/63303") & Site.Request("content", "PhotoRestore/63301"))
        Finally
            File.WriteAllText(Site.ConfigFile, settings)
        End Try
    End Sub

    <Fact>
    Public Sub KbpriceEchoesTheProductsPriceOrErr()
        Site.Execute("insert into cms_product(cms_id,cms_price) values (64401,12.5)")
        ' An existing product echoes its price as text; an unknown id gives err.
        Assert.Equal("12.5", Site.Request("content", "kbprice/64401"))
        Assert.Equal("err", Site.Request("content", "kbprice/64499"))
    End Sub
End Class
