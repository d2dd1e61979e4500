Imports Xunit

' The jobs of 016 ajax (GenerateImages aside): admin pages call them with ?action=...
<Collection("site")>
Public Class AjaxTests
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' Prefixes "action=" to the query and passes the remaining arguments on as name/value pairs.
    ''' </summary>
    Private Function Ajax(ByVal query As String, ByVal ParamArray fields() As String) As String
        Return Site.Request("ajax", "action=" & query, fields)
    End Function

    <Fact>
    Public Sub RestartCacheAnswersOkBehindTheAccessCheck()
        Assert.Equal("ok", Ajax("restartcache"))
        ' This is the same call as above with False added, and the reply becomes the not-logged-in
        ' message.
        Assert.Equal("没有权限,请先登录!", Site.Request("ajax", "action=restartcache", False))
    End Sub

    <Fact>
    Public Sub CommendJobsSetTheCommendOfTheirKind()
        For Each table In {"video", "news", "product", "photo"}
            Site.Execute("insert into cms_" & table & "(cms_id,cms_name) values (931,'a'),(932,'b')")
        Next
        ' Plain "commend" sets the video table, as "commendVideo" does, so video ends with 931=2
        ' and 932=3.
        For Each job In {"commend&id=931&commendid=2", "commendVideo&id=932&commendid=3", "commendNews&id=932&commendid=4", "commendProduct&id=931&commendid=5", "commendPhoto&id=932&commendid=6"}
            Assert.Equal("submitok", Ajax(job))
        Next
        ' Each table's values are joined in cms_id order, and a row no job touched reads 0. For
        ' example, news row 931 gives 0 and news row 932, set by commendNews, gives 4, so the
        ' result is "0,4".
        Assert.Equal("2,3 0,4 5,0 0,6", String.Join(" ", {"video", "news", "product", "photo"}.Select(Function(t) CStr(Site.Scalar("select group_concat(cms_commend) from (select cms_commend from cms_" & t & " where cms_id in (931,932) order by cms_id)")))))
    End Sub

    <Fact>
    Public Sub SubmitStateSetsTheVideoState()
        Site.Execute("insert into cms_video(cms_id,cms_name) values (941,'s')")
        Assert.Equal("submitok", Ajax("submitstate&id=941&state=2"))
        Assert.Equal(2L, Site.Scalar("select cms_state from cms_video where cms_id=941"))
    End Sub

    <Fact>
    Public Sub CheckUserCountsOtherManagersOfThatName()
        Assert.Equal("1", Ajax("checkuser&username=admin"))
        ' Passing id=1 leaves that manager out of the count, so the answer for admin drops from 1
        ' to 0.
        Assert.Equal("0", Ajax("checkuser&username=admin&id=1"))
    End Sub

    <Fact>
    Public Sub CheckRepeatAndUpdatePicLookAtTheVideos()
        Site.Execute("insert into cms_video(cms_id,cms_name,cms_pic) values (951,'dup name','http://a.bokecc.com/1.jpg'),(952,'v','http://cmsplugin.net/2.jpg')")
        Assert.Equal("err", Ajax("checkrepeat&pre_name=dup name"))
        Assert.Equal("ok", Ajax("checkrepeat&pre_name=unique"))
        ' The expected figure is counted from the table at the time of the call, so matching
        ' videos left by other tests sharing the site are counted too.
        Assert.Equal(CStr(Site.Scalar("select count(*) from cms_video where cms_pic like '%bokecc.com%' or cms_pic like '%cmsplugin.net%'")), Ajax("updatepic"))
    End Sub

    <Fact>
    Public Sub TopicDescriptionRoundTrips()
        Site.Execute("insert into cms_topic(cms_id,cms_name) values (961,'t')")
        Assert.Equal("", Ajax("submittopicdes", "pre_id", "961", "pre_des", "<b>x</b> & y"))
        ' The description is stored as posted and read back HTML-encoded.
        Assert.Equal(HttpUtility.HtmlEncode("<b>x</b> & y"), Ajax("gettopicdes&pre_id=961"))
    End Sub

    ' Wide characters count 2: past 8 the name is cut at 14.
    <Fact>
    Public Sub TopicShortensLongNames()
        Site.Execute("insert into cms_topic(cms_id,cms_name) values (971,'短专题'),(972,'中文的一个很长的专题名字'),(973,'A long topic name')")
        Assert.Equal("短专题", Ajax("topic&id=971"))
        ' The seven wide characters 中文的一个很长 count 14, so the name is cut there and ".." is
        ' appended.
        Assert.Equal("中文的一个很长..", Ajax("topic&id=972"))
        ' Fourteen narrow characters, "A long topic n", fill the width of 14 before "..".
        Assert.Equal("A long topic n..", Ajax("topic&id=973"))
    End Sub

    <Fact>
    Public Sub GetSelfLabelAndGetAdEchoTheContent()
        ' The content is stored already encoded by encodeHtml, and getselflabel returns it as
        ' stored.
        Site.Execute("insert into cms_selflabel(cms_id,cms_name,cms_des,cms_content) values (981,'l','d','" & New MainClass.MainClass_Fun().encodeHtml("<p>c</p>") & "')")
        Assert.Equal("&lt;p&gt;c&lt;/p&gt;", Ajax("getselflabel&id=981"))
        Directory.CreateDirectory(Site.TemplateFile("ads"))
        File.WriteAllText(Site.TemplateFile("ads", "side.js"), "document.write('<b>ad</b>');")
        ' getad returns the file's text HTML-encoded, with each apostrophe as &#39;.
        Assert.Equal("document.write(&#39;&lt;b&gt;ad&lt;/b&gt;&#39;);", Ajax("getad&path=/template/default/ads/side.js"))
    End Sub

    <Fact>
    Public Sub ClearTopHitRollsTheCounters()
        Site.Execute("insert into cms_video(cms_id,cms_dayhit,cms_weekhit,cms_monthhit) values (991,1,10,100); insert into cms_news(cms_id,cms_dayhit,cms_weekhit,cms_monthhit) values (991,2,20,200)")
        Dim hits = Function() Site.Scalar("select (select cms_dayhit||','||cms_weekhit||','||cms_monthhit from cms_video where cms_id=991)||' '||(select cms_dayhit||','||cms_weekhit||','||cms_monthhit from cms_news where cms_id=991)")
        Ajax("cleartophit&do=d")
        ' With do=d each day count is added to the week count and then zeroed, so video 1,10,100
        ' becomes 0,11,100 and news 2,20,200 becomes 0,22,200.
        Assert.Equal("0,11,100 0,22,200", hits())
        Site.Execute("update cms_video set cms_dayhit=1 where cms_id=991")
        Ajax("cleartophit&do=dw")
        ' With dw the video's month becomes 100+11+1=112 and its week takes the day count 1, while
        ' news 0,22,200 becomes 0,0,222.
        Assert.Equal("0,1,112 0,0,222", hits())
        Site.Execute("update cms_video set cms_dayhit=5 where cms_id=991")
        Ajax("cleartophit&do=dwm")
        ' With dwm the video's month becomes the old week plus day, 1+5=6, and its week takes 5,
        ' while news 0,0,222 ends all zero.
        Assert.Equal("0,5,6 0,0,0", hits())
    End Sub

    <Fact>
    Public Sub PromptsSuggestTheMatchingTempNames()
        Site.Execute("insert into cms_tempnews(cms_name,cms_keyword,cms_recycle) values ('apple pie','',0),('apple old','',1),('pear','apple',0); insert into cms_TempPhoto(cms_name,cms_recycle) values ('sunset',0),('sun hat',0)")
        ' 'apple old' is left out because cms_recycle is 1, and 'pear' matches through its
        ' keyword. The two replies also differ in the space after the opening brace.
        Assert.Equal("{ query:'apple',suggestions:['apple pie','pear'], data:['ai','at','LI','LT']}", Ajax("tempnewsprompt&query=apple"))
        Assert.Equal("{query:'sun',suggestions:['sunset','sun hat'], data:['ai','at','LI','LT']}", Ajax("TempPhotoPrompt&query=sun"))
        ' A quote in the query or in a name stays inside its script string.
        Site.Execute("insert into cms_tempnews(cms_name,cms_recycle) values ('it''s new',0); insert into cms_TempPhoto(cms_name,cms_recycle) values ('Tom''s hat',0)")
        Assert.Equal("{ query:'it\u0027s',suggestions:['it\u0027s new'], data:['ai','at','LI','LT']}", Ajax("tempnewsprompt&query=it's"))
        Assert.Equal("{query:'Tom\u0027s',suggestions:['Tom\u0027s hat'], data:['ai','at','LI','LT']}", Ajax("TempPhotoPrompt&query=Tom's"))
    End Sub

    <Fact>
    Public Sub ProxyAnswersOKOnlyToFalse()
        Assert.Equal("OK", Ajax("proxy&result=false"))
        ' Any result other than false gets an empty reply.
        Assert.Equal("", Ajax("proxy&result=true"))
    End Sub
End Class
