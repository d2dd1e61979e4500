Imports Xunit

' The jobs of 002 collector, run through the site with a manager's cookies.
<Collection("site")>
Public Class CollectorTests
    ''' <summary>
    ''' Back is the expected reply of actions that finish with an alert carrying an empty message.
    ''' </summary>
    Private ReadOnly Site As Site, Back As String = Site.Alert("")

    Public Sub New(ByVal site As Site)
        Me.Site = site
        ' "insert or ignore" lets each new test instance run this without failing on ids already
        ' present; by kind, as the tests below use them: 1101/1102 news (type 1), 1121/1122 video
        ' (0), 1151/1152 photo (5), 1131/1132 product (2).
        site.Execute("insert or ignore into cms_type(cms_id,cms_name,cms_type) values (1101,'国内',1),(1102,'国际',1),(1121,'电影',0),(1122,'剧集',0),(1151,'风景',5),(1152,'人物',5),(1131,'手机',2),(1132,'电脑',2)")
    End Sub

    ' Sample pages served by the site itself: two lists of three item pages each (links relative,
    ' rooted and absolute; the first two links with a picture beside them), and the item pages.
    Private Sub WriteSamples()
        Dim dir = Path.Combine(Site.Root, "samples")
        Directory.CreateDirectory(dir)
        ' Only item1 and item2 have a picture beside their link, t1.jpg and t2.jpg; item3's link
        ' is the full address from Site.Url.
        Dim list = "<ul id=""list""><li><a href=""item1.html""><img src=""t1.jpg""></a></li><li><a href=""/samples/item2.html""><img src=""t2.jpg""></a></li><li><a href=""" & Site.Url("/samples/item3.html") & """>3</a></li></ul>"
        File.WriteAllText(Path.Combine(dir, "list1.html"), list)
        ' list2 swaps item1 for item4, so its first link points to item4 while the t1.jpg picture
        ' stays beside it.
        File.WriteAllText(Path.Combine(dir, "list2.html"), list.Replace("item1", "item4"))
        For i = 1 To 4
            ' Each item page holds the title in h1, the author in b, the body with a relative
            ' picture p{i}.jpg inside div c, the value "{i}.5" in i, and two flv addresses in li
            ' elements.
            File.WriteAllText(Path.Combine(dir, "item" & i & ".html"), "<h1>Title " & i & "</h1><b>Au " & i & "</b><div id=""c""><p>Body " & i & " <img src=""p" & i & ".jpg""></p></div><i>" & i & ".5</i><ol><li>http://v/" & i & "/a.flv</li><li>http://v/" & i & "/b.flv</li></ol>")
        Next
    End Sub

    ' Saves a rule for a kind through Wizard2Save: the sample list, a title, body, author and more.
    Private Function SaveRule(ByVal kind As String, ByVal name As String, ByVal ParamArray more() As String) As String
        ' Each field has an A and a B marker that bracket the text cut from a page: contact shares
        ' the author's b markers and Fixed shares the price's i markers, so each pair reads the
        ' same text; removecode "p" takes the p tags out of the body.
        Dim fields As New List(Of String) From {"itemname", "Rule " & name, "charset", "utf-8", "pageset", "0", "pageurl0", Site.Url("/samples/list1.html"),
            "listA", "<ul id=""list"">", "listB", "</ul>", "mlinkA", "href=""", "mlinkB", """", "nameA", "<h1>", "nameB", "</h1>", "desA", "<div id=""c"">", "desB", "</div>",
            "authorA", "<b>", "authorB", "</b>", "contactA", "<b>", "contactB", "</b>", "FixedA", "<i>", "FixedB", "</i>", "PicBigA", "<img src=""", "PicBigB", """",
            "priceA", "<i>", "priceB", "</i>", "msrcA", "<li>", "msrcB", "</li>", "playfrom", "FLV", "removecode", "p", "fields", "des,author,contact,Fixed,PicBig,price"}
        ' Extra pairs are appended after the defaults, so callers can add keys such as classid or
        ' autocls.
        fields.AddRange(more)
        ' The rule name rides in the path after the action name; the reply text is returned for
        ' assertions.
        Return Site.Request("gathersoft", "Collect" & kind & "Wizard2Save/" & name, fields.ToArray())
    End Function

    ' 1. Each kind's Save updates its temp row; an apostrophe is stored once; no category is refused.
    <Fact>
    Public Sub TempSavesEditTheCollectedRecordOfEachKind()
        ' Each temp table is emptied and given one row with id 1, the row the saves below edit.
        Site.Execute("delete from cms_tempnews; delete from cms_tempvideo; delete from cms_TempPhoto; delete from cms_TempProduct;
            insert into cms_tempnews(cms_id,cms_name) values (1,'n'); insert into cms_tempvideo(cms_id,cms_name) values (1,'v');
            insert into cms_TempPhoto(cms_id,cms_name) values (1,'p'); insert into cms_TempProduct(cms_id,cms_name) values (1,'g')")
        ' The posted note list "1,3" is stored as 5, and the apostrophes in the title and content
        ' are kept as one character each.
        Assert.Equal(Site.Alert("修改成功"), Site.Request("gathersoft", "TempNewsSave/news", "pre_id", "1", "pre_title", "O'Neil", "pre_type", "1102", "pre_author", "me", "pre_content", "it's", "pre_note", "1,3"))
        ' Repeated playfrom/playurl pairs become one playdata string: each source as name, "$$",
        ' episode label, "$", address, "$", a code, with sources joined by "$$$", as the assertion
        ' on cms_playdata spells out.
        Assert.Equal(Site.Alert("保存成功"), Site.Request("gathersoft", "TempVideoSave", "pre_id", "1", "pre_name", "V'1", "pre_type", "1121", "pre_actor", "A", "pre_playfrom", "FLV", "pre_playurl", "http://x/1.flv", "pre_playfrom", "优酷", "pre_playurl", "http://y/2"))
        Assert.Equal(Site.Alert("保存成功"), Site.Request("gathersoft", "TempPhotoSave", "pre_id", "1", "pre_title", "P'1", "pre_type", "1152", "pre_from", "src"))
        ' The product save answers with its own alert text.
        Assert.Equal(Site.Alert("商品修改成功！"), Site.Request("gathersoft", "TempProductSave", "pre_id", "1", "pre_title", "G'1", "pre_type", "1132", "pre_price", "12.5", "pre_attribute", "a'b"))
        ' The title goes to cms_name, pre_content to cms_des, and for photos pre_from to
        ' cms_Origin.
        Assert.Equal("O'Neil:1102:me:it's:5", Site.Rows("select cms_name||':'||cms_type||':'||cms_author||':'||cms_des||':'||cms_note v from cms_tempnews"))
        Assert.Equal("V'1:1121:A:FLV$$第1集$http://x/1.flv$flv$$$优酷$$第1集$http://y/2$youku", Site.Rows("select cms_name||':'||cms_type||':'||cms_actor||':'||cms_playdata v from cms_tempvideo"))
        Assert.Equal("P'1:1152:src G'1:1132:12.5:a'b", Site.Rows("select cms_name||':'||cms_type||':'||cms_Origin v from cms_TempPhoto union all select cms_name||':'||cms_type||':'||cms_price||':'||cms_attribute from cms_TempProduct"))
        ' An empty category is refused for news and a non-numeric one for video, each as a plain
        ' message.
        Assert.Equal("请选择分类", Site.Request("gathersoft", "TempNewsSave/news", "pre_id", "1", "pre_title", "x", "pre_type", ""))
        Assert.Equal("请选择分类", Site.Request("gathersoft", "TempVideoSave", "pre_id", "1", "pre_name", "x", "pre_type", "x"))
    End Sub

    ' 2. One row by id, a posted list, or the whole table, in each kind's own table.
    <Fact>
    Public Sub TempDeletesRemoveTheirKindsRows()
        Site.Execute("delete from cms_tempnews; delete from cms_tempvideo; delete from cms_TempPhoto; delete from cms_TempProduct;
            insert into cms_tempnews(cms_id) values (1),(2),(3),(4); insert into cms_tempvideo(cms_id) values (1),(2),(3);
            insert into cms_TempPhoto(cms_id) values (1),(2),(3),(4); insert into cms_TempProduct(cms_id) values (1),(2),(3)")
        ' Trace: news 1 by id and 2,3 by list leave n4; video 2 and 3 leave v1; photo 1, 2 and
        ' then 3 through DelAllTempPhoto leave p4; product 3 and 1 leave g2.
        Assert.Equal(Back, Site.Request("gathersoft", "TempNewsDel/1"))
        Site.Request("gathersoft", "TempNewsDelAll", "pre_id", "2, 3")
        Site.Request("gathersoft", "TempVideoDel/2")
        Site.Request("gathersoft", "TempVideoDelAll", "pre_id", "3")
        Site.Request("gathersoft", "TempPhotoDel/1")
        Site.Request("gathersoft", "TempPhotoDelAll", "pre_id", "2")
        Site.Request("gathersoft", "DelAllTempPhoto", "pre_id", "3")
        Site.Request("gathersoft", "TempProductDel/3")
        Site.Request("gathersoft", "TempProductDelAll", "pre_id", "1")
        Assert.Equal("n4 v1 p4 g2", Site.Rows("select 'n'||cms_id v from cms_tempnews union all select 'v'||cms_id from cms_tempvideo union all select 'p'||cms_id from cms_TempPhoto union all select 'g'||cms_id from cms_TempProduct"))
        ' "/all" in the path empties the whole table without any posted ids.
        Site.Request("gathersoft", "TempVideoDelAll/all")
        Site.Request("gathersoft", "DelAllTempPhoto/all")
        Assert.Equal(0L, Site.Scalar("select (select count(*) from cms_tempvideo)+(select count(*) from cms_TempPhoto)"))
    End Sub

    ' 3. The posted rows move to the chosen category; no rows posted says so.
    <Fact>
    Public Sub TempSetTypesMoveRowsToACategory()
        Site.Execute("delete from cms_tempnews; delete from cms_tempvideo; delete from cms_TempPhoto;
            insert into cms_tempnews(cms_id) values (1),(2),(3); insert into cms_tempvideo(cms_id) values (1),(2); insert into cms_TempPhoto(cms_id) values (1),(2)")
        ' Only posted ids move: n2 and v1 keep type 0, and "1,2" without a space moves both
        ' photos.
        Assert.Equal(Back, Site.Request("gathersoft", "TempNewsSetType", "movetype", "1102", "pre_id", "1, 3"))
        Site.Request("gathersoft", "TempVideoSetType", "movetype", "1122", "pre_id", "2")
        Site.Request("gathersoft", "TempPhotoSetType", "movetype", "1151", "pre_id", "1,2")
        Assert.Equal("n1:1102 n2:0 n3:1102 v1:0 v2:1122 p1:1151 p2:1151", Site.Rows("select 'n'||cms_id||':'||cms_type v from cms_tempnews union all select 'v'||cms_id||':'||cms_type from cms_tempvideo union all select 'p'||cms_id||':'||cms_type from cms_TempPhoto"))
        Assert.Equal("请选择需要移动分类的数据", Site.Request("gathersoft", "TempVideoSetType", "movetype", "1122", "pre_id", ""))
    End Sub

    ' 4. A batch import pages on to "导入完成"; rows without an allowed category are reported and
    ' left; a live row of the same name is updated; the selected mode takes the chosen category.
    <Fact>
    Public Sub TempImportsCopyRowsIntoTheLiveTables()
        ' The news rows cover three outcomes: cn1 has a news category, cn2 has none, and cn3 has
        ' 1121, a video category, which counts as none for news; cp1 already exists live as 7001
        ' under 1151.
        Site.Execute("delete from cms_tempnews; delete from cms_tempvideo; delete from cms_TempPhoto; delete from cms_TempProduct;
            insert into cms_tempnews(cms_id,cms_name,cms_type,cms_author) values (1,'cn1',1101,'a'),(2,'cn2',0,'b'),(3,'cn3<br>',1121,'c');
            insert into cms_tempvideo(cms_id,cms_name,cms_type,cms_state,cms_addtime) values (1,'cv1',0,0,'2020-01-01'),(2,'cv2',1122,3,'2020-01-02');
            insert into cms_TempPhoto(cms_id,cms_name,cms_type) values (1,'cp1',1152); insert into cms_photo(cms_id,cms_name,cms_type) values (7001,'cp1',1151);
            insert into cms_TempProduct(cms_id,cms_name,cms_type,cms_price) values (1,'cg1',1131,9.5)")
        ' Path "/1" selects the batch mode; its first page reports each row, and failed names
        ' appear HTML-escaped.
        Dim page1 = Site.Request("gathersoft", "TempNewsImport/1")
        Assert.Contains("导入成功 ID:1" & vbTab & "cn1", page1)
        Assert.Contains("没选择分类</font> 导入失败 ID:2 cn2", page1)
        Assert.Contains("没选择分类</font> 导入失败 ID:3 cn3&lt;br&gt;<br>", page1)
        ' The page ends by redirecting to the next page, and that page reports completion because
        ' only rows without a category remain.
        Assert.Contains("location.href='?TempNewsImport/1/1.html'", page1)
        Assert.Equal("导入完成", Site.Request("gathersoft", "TempNewsImport/1/2.html"))
        ' Selected mode imports the posted ids under the posted type, so cn2 goes in under 1102
        ' although its temp row has 0.
        Assert.Contains("导入成功 ID:2" & vbTab & "cn2", Site.Request("gathersoft", "TempNewsImport", "pre_id", "2", "type", "1102"))
        ' cv1 has no category and stays; cv2 goes in with its state 3.
        Assert.Contains("导入成功 ID:2" & vbTab & "cv2", Site.Request("gathersoft", "TempVideoImport/1"))
        ' cp1 matches the live photo of the same name, so that row is updated: it keeps id 7001
        ' and takes type 1152.
        Site.Request("gathersoft", "TempPhotoImport/1")
        Site.Request("gathersoft", "TempProductImport/all")
        ' The glob picks names like cn1 only; the third field is cms_author for news, cms_state
        ' for video, cms_id for photo and cms_price for product.
        Assert.Equal("cn1:1101:a cn2:1102:b cv2:1122:3 cp1:1152:7001 cg1:1131:9.5", Site.Rows("select cms_name||':'||cms_type||':'||cms_author v from cms_news where cms_name glob 'c[nvpg][0-9]' union all select cms_name||':'||cms_type||':'||cms_state from cms_video where cms_name glob 'c[nvpg][0-9]' union all select cms_name||':'||cms_type||':'||cms_id from cms_photo where cms_name glob 'c[nvpg][0-9]' union all select cms_name||':'||cms_type||':'||cms_price from cms_product where cms_name glob 'c[nvpg][0-9]'"))
        ' Imported temp rows get cms_inbase 1 and failed ones keep 0, so cn3 and cv1 stay 0.
        Assert.Equal("1:1 2:1 3:0 cv1:0 cv2:1", Site.Rows("select cms_id||':'||cms_inbase v from cms_tempnews union all select cms_name||':'||cms_inbase from cms_tempvideo"))
        Assert.Equal("请选择数据", Site.Request("gathersoft", "TempPhotoImport", "pre_id", ""))
    End Sub

    ' 4b. Imported rows leave the inbase=0 set, so a batch run reads a page again until it imports
    ' nothing there: every row of a set longer than a page is reached, and rows without a category end it.
    <Fact>
    Public Sub BatchImportReachesEveryRowOfALongSet()
        ' 260 news rows, of which 1 and 2 have type 0 and the rest 1101.
        Site.Execute("delete from cms_tempnews; with recursive n(i) as (select 1 union all select i+1 from n where i<260)
            insert into cms_tempnews(cms_id,cms_name,cms_type) select i,'bn'||i,case when i<3 then 0 else 1101 end from n")
        Dim reply = Site.Request("gathersoft", "TempNewsImport/1"), pages = 1
        ' Follows each page's redirect target, taken from its location.href script, until the
        ' reply is "导入完成"; the cap of ten pages keeps a run that never completes from hanging the
        ' test.
        While reply <> "导入完成" AndAlso pages < 10
            reply = Site.Request("gathersoft", Regex.Match(reply, "location.href='\?([^']+)'").Groups(1).Value)
            pages += 1
        End While
        ' The imported live rows are removed before the asserts, so they are gone even if an
        ' assert fails.
        Site.Execute("delete from cms_news where cms_name like 'bn%'")
        Assert.Equal("导入完成", reply)
        ' Every row with a category was imported across the pages; only the two without one keep
        ' inbase 0.
        Assert.Equal("1 2", Site.Column("tempnews", "cms_id", "cms_inbase=0"))
    End Sub

    ' 8. Collected clients not yet imported go into the client table once; DelAll empties the temp table.
    <Fact>
    Public Sub TempClientImportAndDelAll()
        Site.Execute("delete from cms_TempClient; delete from cms_Client where cms_email like '%@x';
            insert into cms_TempClient(cms_contact,cms_email,cms_inbase) values ('Li','li@x',0),('Wang','w@x',0),('Old','o@x',1)")
        ' Li and Wang have inbase 0 and are imported; Old has inbase 1 and is skipped.
        Assert.Equal(Site.Alert("导入完成"), Site.Request("gathersoft", "TempClientImport"))
        ' A second import adds no duplicates, so only the two clients appear below.
        Site.Request("gathersoft", "TempClientImport")
        Assert.Equal("Li:li@x Wang:w@x", Site.Rows("select cms_contact||':'||cms_email v from cms_Client where cms_email like '%@x'"))
        Assert.Equal(Back, Site.Request("gathersoft", "TempClientDelAll"))
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_TempClient"))
    End Sub

    ' 5. The posted rule is written as one JSON object, its cache is cleared.
    <Fact>
    Public Sub Wizard2SaveWritesTheRuleFile()
        ' A cache file for w.txt is put in place so the save can be seen removing it.
        Dim cache = Site.TemplateFile("collect", "cache", "news", "w.txt.json")
        Directory.CreateDirectory(Path.GetDirectoryName(cache))
        File.WriteAllText(cache, "{}")
        ' The starred name resolves to the file read back below, collect/items/news/w.txt under
        ' the template folder.
        Assert.Equal(Site.Alert("保存成功"), SaveRule("News", "..*..*template*default*collect*items*news*w.txt", "getpart", "1", "classid", "1101", "pageurl2", "a\nb"))
        Dim rule = File.ReadAllText(Site.TemplateFile("collect", "items", "news", "w.txt"))
        For Each pair In {"""itemname"":""Rule ..*..*template*default*collect*items*news*w.txt""", """getpart"":true", """autocls"":false", """classid"":1101", """pageurl2"":""a\nb""", """authorA"":""\u003cb\u003e""", """removecode"":""p"""}
            Assert.Contains(pair, rule)
        Next
        Assert.False(File.Exists(cache))
    End Sub

    ' 6. Demo fetches the list and each item and shows the item's fields, storing nothing.
    <Fact>
    Public Sub DemoShowsWhatARuleGathers()
        WriteSamples()
        ' A bare rule name is saved into the news items folder, where the starred path in the next
        ' request finds it.
        SaveRule("News", "demo.txt", "classid", "1101")
        ' The row count is taken first so the test can show the demo stores nothing.
        Dim stored = Site.Scalar("select count(*) from cms_tempnews")
        Dim page = Site.Request("gathersoft", "CollectNewsDemo/..*..*template*default*collect*items*news*demo.txt/true")
        Assert.Contains("添加待采集文章：(3篇)", page)
        For i = 1 To 3
            Dim url = Site.Url("/samples/")
            ' All three link forms, relative, rooted and absolute, resolve to the same absolute
            ' item address, and classid 1101 shows as its category name.
            Assert.Contains("来源地址:" & url & "item" & i & ".html" & vbCrLf & "标  题: Title " & i & vbCrLf & "分  类: 国内", page)
            Assert.Contains("作  者: Au " & i, page)
            ' The body's relative picture is made absolute and the whole body is shown
            ' HTML-escaped, without the p tags that removecode takes out.
            Assert.Contains("正  文: Body " & i & " &lt;img src=&quot;" & url & "p" & i & ".jpg&quot;&gt;", page)
        Next
        Assert.EndsWith("采集完成", page)
        Assert.Equal(stored, Site.Scalar("select count(*) from cms_tempnews"))
        Assert.Contains("规则不存在", Site.Request("gathersoft", "CollectNewsDemo/..*..*template*default*collect*items*news*none.txt/true"))
        ' No item page has a link with class "play", so with playgetsrc 2 Title 1 finds no film
        ' address and is reported as ignored.
        SaveRule("Video", "p2.txt", "classid", "1121", "playgetsrc", "2", "playlinkA", "<a class=""play"" href=""", "playlinkB", """")
        Assert.Contains("忽略无效电影: Title 1 原因: 没有影片地址", Site.Request("gathersoft", "CollectVideoDemo/..*..*template*default*collect*items*video*p2.txt/true"))
    End Sub

    ' 7. Each kind's rule stores every item in its temp table; a list of rule files goes on to the
    ' next one, the last says "采集完成"; a missing rule file is reported.
    <Fact>
    Public Sub ExecesFileStoresWhatEachKindsRuleGathers()
        WriteSamples()
        Site.Execute("delete from cms_tempnews; delete from cms_tempvideo; delete from cms_TempPhoto; delete from cms_TempProduct; delete from cms_TempClient")
        SaveRule("News", "e.txt", "classid", "1101")
        ' Two rule files are listed; after the first, the reply schedules the same request with
        ' index 1 instead of ending.
        Assert.EndsWith("<script>setTimeout(function (){location='?CollectNewsExecesFile/e.txt,e.txt/1.html'},Math.max(1*100,250));</script>", Site.Request("gathersoft", "CollectNewsExecesFile/e.txt,e.txt/0"))
        For Each kind In {"Video:1121", "Photo:1151", "Product:1131", "Client:0"}
            SaveRule(kind.Split(":"c)(0), "e.txt", "classid", kind.Split(":"c)(1))
            ' A single listed file ends the run at once with "采集完成"; the client rule is saved with
            ' classid 0.
            Assert.EndsWith("采集完成", Site.Request("gathersoft", "Collect" & kind.Split(":"c)(0) & "ExecesFile/e.txt/0"))
        Next
        Dim url = Site.Url("/samples/item")
        ' News rows carry the category id and name from classid 1101 and each item's absolute
        ' source address.
        Assert.Equal($"Title 1:1101:国内:Au 1:{url}1.html Title 2:1101:国内:Au 2:{url}2.html Title 3:1101:国内:Au 3:{url}3.html", Site.Rows("select cms_name||':'||cms_type||':'||cms_typename||':'||cms_author||':'||cms_fromurl v from cms_tempnews where cms_inbase=0 order by cms_id"))
        ' Both li matches on an item page are kept as addresses, joined by "##" after "FLV$$".
        Assert.Equal("Title 1:1121:FLV$$http://v/1/a.flv##http://v/1/b.flv Title 2:1121:FLV$$http://v/2/a.flv##http://v/2/b.flv Title 3:1121:FLV$$http://v/3/a.flv##http://v/3/b.flv", Site.Rows("select cms_name||':'||cms_type||':'||cms_playdata v from cms_tempvideo order by cms_id"))
        ' substr(cms_name,7) takes the number after "Title ", so each photo's address must contain
        ' its own p{n}.jpg.
        Assert.Equal("Title 1:1151:Au 1:1 Title 2:1151:Au 2:1 Title 3:1151:Au 3:1", Site.Rows("select cms_name||':'||cms_type||':'||cms_Author||':'||(instr(cms_PhotoUrl,'/samples/p'||substr(cms_name,7)||'.jpg')>0) v from cms_TempPhoto order by cms_id"))
        ' The product price and the client's Fixed field both come from the i text "{n}.5", and
        ' the client contact from the author's b text.
        Assert.Equal("Title 1:1131:1.5 Title 2:1131:2.5 Title 3:1131:3.5 Au 1:1.5 Au 2:2.5 Au 3:3.5", Site.Rows("select cms_name||':'||cms_type||':'||cms_price v from cms_TempProduct union all select cms_contact||':'||cms_Fixed from cms_TempClient"))
        Assert.Contains("规则不存在", Site.Request("gathersoft", "CollectProductExecesFile/none.txt/0"))
    End Sub

    ' With category mapping and no category rule, an item goes to the category named as its title.
    <Fact>
    Public Sub MappedCategoryWithoutARuleComesFromTheTitle()
        WriteSamples()
        ' Category 1103 is named exactly like the first title and removed again after the run so
        ' it does not stay for other tests.
        Site.Execute("delete from cms_tempnews; insert into cms_type(cms_id,cms_name,cms_type) values (1103,'Title 1',1)")
        SaveRule("News", "ac.txt", "autocls", "1", "fields", "pic", "picA", "<img src=""", "picB", """")
        Site.Request("gathersoft", "CollectNewsExecesFile/ac.txt/0")
        Site.Execute("delete from cms_type where cms_id=1103")
        ' Only Title 1 matches a category name; the other titles find none and get type 0.
        Assert.Equal("Title 1:1103 Title 2:0 Title 3:0", Site.Rows("select cms_name||':'||cms_type v from cms_tempnews order by cms_id"))
    End Sub

    ' Paged list addresses ({$ID} from istart to iend) are each fetched once and the run ends; with
    ' picmode 1 an item's picture is the one beside its link on the list page.
    <Fact>
    Public Sub PagedListsAndListPagePicturesAreGathered()
        WriteSamples()
        ' pageset 1 builds list addresses from pageurl1 by putting each number from istart to
        ' iend, stepping by 1, in place of {$ID}: list1.html and list2.html.
        SaveRule("News", "paged.txt", "classid", "1101", "pageset", "1", "istart", "1", "iend", "2", "step", "1", "picmode", "1", "fields", "pic", "picA", "<img src=""", "picB", """",
                 "pageurl1", Site.Url("/samples/list{$ID}.html"))
        Dim page = Site.Request("gathersoft", "CollectNewsDemo/..*..*template*default*collect*items*news*paged.txt/true")
        ' Each of the two lists yields three articles, so the heading appears exactly twice.
        Assert.Equal(2, Split(page, "添加待采集文章：(3篇)").Length - 1)
        ' Each entry pairs an item number with the list picture beside its link: item4 on list2
        ' sits by t1.jpg; item3 has no picture and is not checked.
        For Each item In {"1:t1", "2:t2", "4:t1"}
            Assert.Contains("标  题: Title " & item(0) & vbCrLf & "分  类: 国内" & vbCrLf & "来  源: " & vbCrLf & "作  者: Au " & item(0) & vbCrLf, page)
            ' The picture line ends with the list page's tN.jpg resolved to an absolute address on
            ' the local site.
            Assert.Matches("Title " & item(0) & "\r\n(.*\r\n){3}日  期: .*\r\n图  片: 颜色\{taldebex:##\}http://127.0.0.1:\d+/samples/" & item.Substring(2) & ".jpg", page)
        Next
        Assert.EndsWith("采集完成", page)
    End Sub

    ' 8. FreeGather drops a rule's cache; CollectRemoveesFile also deletes the rule, and only rules.
    <Fact>
    Public Sub FreeGatherAndCollectRemoveesFileClearARule()
        ' Saves gone.txt into the client items folder with the default fields.
        SaveRule("Client", "gone.txt")
        Dim dir = Site.TemplateFile("collect")
        Dim cache = Path.Combine(dir, "cache", "client", "gone.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(cache))
        ' Two cache files, .json and .tmp, are named after the rule.
        File.WriteAllText(cache & ".json", "{}") : File.WriteAllText(cache & ".tmp", "")
        ' FreeGather removes both cache files but keeps the rule file.
        Assert.Equal(Back, Site.Request("gathersoft", "FreeGather/..*..*template*default*collect*items*client*gone.txt"))
        Assert.False(File.Exists(cache & ".json") OrElse File.Exists(cache & ".tmp"))
        Assert.True(File.Exists(Path.Combine(dir, "items", "client", "gone.txt")))
        File.WriteAllText(cache & ".json", "{}")
        ' Given the rule and the site's config file together, CollectRemoveesFile deletes the rule
        ' and its cache but leaves the config file in place.
        Assert.Equal(Back, Site.Request("gathersoft", "CollectRemoveesFile/..*..*template*default*collect*items*client*gone.txt,..*..*inc*inc.config"))
        Assert.False(File.Exists(Path.Combine(dir, "items", "client", "gone.txt")) OrElse File.Exists(cache & ".json"))
        Assert.True(File.Exists(Site.ConfigFile))
    End Sub
End Class
