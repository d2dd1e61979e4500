Imports Xunit

' The jobs of 001 club, run through the site with a manager's cookies.
<Collection("site")>
Public Class ClubTests
    ''' <summary>
    ''' xUnit passes the site in through the constructor, and every request, query and SQL statement
    ''' below goes through it; the Collection attribute keeps these tests from running in parallel
    ''' with other classes of the "site" collection.
    ''' </summary>
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' Clears earlier club users and their posts, then inserts three users the condition tests
    ''' trace against: club_a (group 81, 5 logins, last login 2 days ago, joined 100 days ago, 2
    ''' posts), club_b (group 82, 50 logins, last login 30 days ago, joined 10 days ago, 3 posts)
    ''' and club_c (group 81, 20 logins, logged in now, joined 400 days ago, 1 post).
    ''' </summary>
    Private Sub AddUsers()
        Site.Execute("delete from cms_user where cms_userName like 'club%'; delete from cms_ItemInfo where cms_inputer like 'club%';
            insert into cms_user(cms_userName,cms_GroupID,cms_LoginTimes,cms_LastLoginTime,cms_JoinDate) values
            ('club_a',81,5,datetime('now','localtime','-2 days'),datetime('now','localtime','-100 days')),
            ('club_b',82,50,datetime('now','localtime','-30 days'),datetime('now','localtime','-10 days')),
            ('club_c',81,20,datetime('now','localtime'),datetime('now','localtime','-400 days'));
            insert into cms_ItemInfo(cms_inputer) values ('club_a'),('club_a'),('club_b'),('club_b'),('club_b'),('club_c')")
    End Sub

    <Fact>
    Public Sub GuestMedalPubSaveAwardsEveryOrNamedUsers()
        AddUsers()
        ' UserType 0 awards the medal to every user row, not only the club ones; the posted "1, 2"
        ' is stored without its space, as the next line checks across the whole table.
        Assert.Equal(Site.Alert("操作成功!"), Site.Request("club", "GuestMedalPubSave", "UserType", "0", "medalid", "1, 2"))
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_user where cms_medal<>'1,2'"))
        ' UserType 1 awards only the listed names, and the alert reports how many users were
        ' awarded.
        Assert.Equal(Site.Alert("操作成功!本次颁发2个用户."), Site.Request("club", "GuestMedalPubSave", "UserType", "1", "medalid", "3", "UserName", "club_a,club_c"))
        ' A new award replaces the old value rather than appending: club_a and club_c go from
        ' "1,2" to "3" while club_b keeps "1,2", giving "3 1,2 3" in row order.
        Assert.Equal("3 1,2 3", Site.Column("user", "cms_medal", "cms_userName like 'club%'"))
        ' Without a UserType the reply is a bare message, not an alert; a medalid of only a space
        ' counts as no medal chosen.
        Assert.Equal("请选择勋章的用户类别!", Site.Request("club", "GuestMedalPubSave", "medalid", "3"))
        Assert.Equal("对不起,您没有选择勋章!", Site.Request("club", "GuestMedalPubSave", "UserType", "1", "medalid", " ", "UserName", "club_b"))
    End Sub

    ' Type 2 filters on group, login count, post count (from iteminfo) and days since the last login or the registration.
    <Fact>
    Public Sub GuestMedalPubSaveByConditionsAwardsOnlyMatchingUsers()
        AddUsers()
        ' Traced against AddUsers: medal 4 (10 logins, type 0) reaches club_b and club_c; medal 5
        ' (2 posts, type 0, last login 7 days, type 1) reaches only club_a, since club_b last
        ' logged in 30 days ago and club_c has one post; medal 6 (group 81, registered 200 days,
        ' type 0) reaches only club_c at 400 days. Each award replaces the last, so the rows end
        ' as 5, 4, 6.
        Site.Request("club", "GuestMedalPubSave", "UserType", "2", "medalid", "4", "GroupID", "81, 82", "Logins", "10", "LoginsType", "0")
        Site.Request("club", "GuestMedalPubSave", "UserType", "2", "medalid", "5", "GroupID", "81,82", "UserArticle", "2", "UserArticleType", "0", "LoginTime", "7", "LoginTimeType", "1")
        Site.Request("club", "GuestMedalPubSave", "UserType", "2", "medalid", "6", "GroupID", "81", "RegTime", "200", "RegTimeType", "0")
        Assert.Equal("5 4 6", Site.Column("user", "cms_medal", "cms_userName like 'club%'"))
        ' A non-numeric group id is refused before any award, so no user holds medal 7.
        Assert.Equal("请正确选取相应的用户组.", Site.Request("club", "GuestMedalPubSave", "UserType", "2", "medalid", "7", "GroupID", "81,x"))
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_user where cms_medal='7'"))
    End Sub

    <Fact>
    Public Sub ModifySaveEditsOneMedalAndRefusesABadId()
        Site.Execute("insert into cms_GuestMedal(cms_id,cms_Name) values (801,'old')")
        ' The medal id comes from the path after modifySave/; FDL is stored in cms_Expression and
        ' GradeID in cms_gradeid, both with the spaces after commas removed, and lqfs goes to
        ' cms_LQFS.
        Assert.Equal(Site.Alert("恭喜,勋章详情修改成功!"), Site.Request("club", "modifySave/801", "MedalName", "Star", "Status", "1", "ICO", "s.gif",
                                                            "Descript", "best", "lqfs", "2", "FDL", "1, 0,3", "GradeID", "4, 5"))
        Assert.Equal("Star|1|s.gif|best|2|1,0,3|4,5", Site.Scalar("select cms_Name||'|'||cms_Status||'|'||cms_ICO||'|'||cms_Descript||'|'||cms_LQFS||'|'||cms_Expression||'|'||cms_gradeid from cms_GuestMedal where cms_id=801"))
        ' A non-numeric id in the path is answered with a plain message and nothing is written.
        Assert.Equal("参数传递出错啦!", Site.Request("club", "modifySave/x", "MedalName", "Bad"))
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_GuestMedal where cms_Name='Bad'"))
    End Sub

    <Fact>
    Public Sub GuestMedalAddSaveAndDel()
        Site.Execute("insert into cms_GuestMedal(cms_id,cms_Name) values (811,'a'),(812,'b')")
        ' Fields not posted take defaults: LQFS 0 and an Expression of eight zeros, as the next
        ' line checks.
        Assert.Equal(Site.Alert("恭喜,勋章添加成功!"), Site.Request("club", "GuestMedalAdd", "MedalName", "New", "Status", "1", "ico", "n.gif"))
        Assert.Equal("1|n.gif|0|0,0,0,0,0,0,0,0", Site.Scalar("select cms_Status||'|'||cms_ICO||'|'||cms_LQFS||'|'||cms_Expression from cms_GuestMedal where cms_Name='New'"))
        Assert.Equal("请输入勋章名称!", Site.Request("club", "GuestMedalAdd", "MedalName", ""))
        ' The batch save reads each id in MedalID and the fields suffixed with that id; the
        ' apostrophe in "A'1" is stripped to "A1", and the missing Status812 becomes 0.
        Assert.Equal(Site.Alert("恭喜您!批量更新勋章成功!"), Site.Request("club", "GuestMedalSave", "MedalID", "811, 812", "MedalName811", "A'1", "Ico811", "a.gif", "Status811", "1",
                                                               "MedalName812", "B", "Ico812", "b.gif"))
        Assert.Equal("A1:a.gif:1 B:b.gif:0", Site.Column("GuestMedal", "cms_Name||':'||cms_ICO||':'||cms_Status", "cms_id in (811,812)"))
        ' Deletes only the id named in the path, leaving 812.
        Assert.Equal(Site.Alert("恭喜,勋章删除成功!"), Site.Request("club", "GuestMedalDel/811"))
        Assert.Equal("812", Site.Column("GuestMedal", "cms_id", "cms_id in (811,812)"))
    End Sub

    <Fact>
    Public Sub AskGradeAddSaveAndDel()
        Site.Execute("insert into cms_AskGrade(cms_id,cms_UserTitle) values (821,'a'),(822,'b')")
        ' The Rank field is stored as cms_Ico, an empty clubpostnum becomes 0, and the new row
        ' gets cms_typeflag 1.
        Assert.Equal(Site.Alert("恭喜,等级头衔成功!"), Site.Request("club", "AskGradeAdd", "UserTitle", "Newbie", "Score", "10", "Rank", "1.gif", "clubpostnum", "", "Color", "red"))
        Assert.Equal("10|1.gif|0|1|red", Site.Scalar("select cms_Score||'|'||cms_Ico||'|'||cms_clubpostnum||'|'||cms_typeflag||'|'||cms_Color from cms_AskGrade where cms_UserTitle='Newbie'"))
        ' A non-numeric score is refused with a plain message.
        Assert.Equal("积分必须用数字!", Site.Request("club", "AskGradeAdd", "UserTitle", "Bad", "Score", "ten"))
        ' Per-id suffixed fields again: the empty Score821 is stored as 0 and the missing
        ' clubpostnum822 as 0.
        Assert.Equal(Site.Alert("恭喜您!保存用户积分等级成功!"), Site.Request("club", "AskGradeSave", "GradeID", "821, 822", "UserTitle821", "A", "Score821", "", "Ico821", "a.gif", "Color821", "green", "clubpostnum821", "3",
                                                                  "UserTitle822", "B", "Score822", "200", "Ico822", "b.gif", "Color822", "gold"))
        Assert.Equal("A:0:a.gif:green:3 B:200:b.gif:gold:0", Site.Column("AskGrade", "cms_UserTitle||':'||cms_Score||':'||cms_Ico||':'||cms_Color||':'||cms_clubpostnum", "cms_id in (821,822)"))
        Assert.Equal(Site.Alert("恭喜,等级头衔删除成功!"), Site.Request("club", "AskGradeDel/822"))
        Assert.Equal("821", Site.Column("AskGrade", "cms_id", "cms_id in (821,822)"))
    End Sub

    <Fact>
    Public Sub GuestBoardSaveAddsAndEditsABoard()
        ' An OrderID of "x" does not stop the add; the new board's id is then taken as the largest
        ' id, which holds only while nothing else inserts boards at the same time.
        Assert.Equal(Site.Alert("添加成功,是否继续添加"), Site.Request("club", "GuestBoardSave/add", "Locked", "1", "BoardName", "Chat", "Note", "talk", "OrderID", "x"))
        Dim id = CLng(Site.Scalar("select max(cms_id) from cms_GuestBoard"))
        ' The target id follows "edit/" in the path; success is an alert with no message, and the
        ' board keeps ParentID 0.
        Assert.Equal(Site.Alert(), Site.Request("club", "GuestBoardSave/edit/" & id, "Locked", "0", "BoardName", "Chat2", "Note", "talk2", "OrderID", "5"))
        Assert.Equal("Chat2:talk2:0:5:0", Site.Column("GuestBoard", "cms_BoardName||':'||cms_Note||':'||cms_Locked||':'||cms_OrderID||':'||cms_ParentID", "cms_id=" & id))
    End Sub

    <Fact>
    Public Sub GuestBoardSaveSmallJoinsTheSeventySettings()
        Site.Execute("insert into cms_type(cms_id,cms_name,cms_type) values (831,'board',8)")
        Dim fields As New List(Of String)
        ' Posts Settings1 to Settings70 but skips Settings2; Settings1 carries a space and each
        ' other field its own number.
        For i = 1 To 70
            If i <> 2 Then fields.AddRange({"Settings" & i, If(i = 1, "a b", CStr(i))})
        Next
        Assert.Equal(Site.Alert("权限修改成功!"), Site.Request("club", "GuestBoardSaveSmall/x/831", fields.ToArray()))
        Dim unionid = CStr(Site.Scalar("select cms_unionid from cms_type where cms_id=831"))
        ' The settings are joined in order, each followed by "[tag]": the space in "a b" is
        ' removed, and the missing Settings2 leaves an empty slot between two tags.
        Assert.StartsWith("ab[tag][tag]3[tag]", unionid)
        Assert.EndsWith("[tag]69[tag]70[tag]", unionid)
        ' Seventy tags means all seventy slots are written, the missing one included.
        Assert.Equal(70, unionid.Split({"[tag]"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub GuestBookUpdateRecyclesDeletesAndVerifies()
        Site.Execute("insert into cms_GuestBook(cms_id) values (841),(842),(843),(844)")
        ' 841 to 843 go to the recycle bin (DelTF 1); 842 is then restored, and delrecycle still
        ' removes 843 although "x" is in the same list.
        Assert.Equal(Site.Alert(), Site.Request("club", "GuestBookUpdate/recycle", "pre_id", "841,842,843"))
        Site.Request("club", "GuestBookUpdate/unrecycle/842")
        Site.Request("club", "GuestBookUpdate/delrecycle", "pre_id", "843, x")
        ' Checking sets Verific 1 on 841, 842 and 844; unchecking 842 clears it again, giving the
        ' three rows asserted below.
        Assert.Equal(Site.Alert("信息审核成功,确认返回!"), Site.Request("club", "GuestBookUpdate/check", "pre_id", "841, 842,844"))
        Assert.Equal(Site.Alert("信息撤销成功,确认返回!"), Site.Request("club", "GuestBookUpdate/uncheck/842"))
        Assert.Equal("841:1:1 842:0:0 844:0:1", Site.Column("GuestBook", "cms_id||':'||cms_DelTF||':'||cms_Verific", "cms_id between 841 and 844"))
        ' An empty id list answers with an alert, not a plain message.
        Assert.Equal(Site.Alert("请至少选择一条信息记录!"), Site.Request("club", "GuestBookUpdate/delrecycle", "pre_id", ""))
    End Sub

    <Fact>
    Public Sub ClubSetTypeMovesPostsAndLogs()
        Site.Execute("insert into cms_GuestBook(cms_id) values (851),(852),(853)")
        ' Only the posted rows move to board 7, so 852 keeps 0.
        Assert.Equal(Site.Alert(), Site.Request("club", "ClubSetType", "movetype", "7", "pre_id", "851, 853"))
        Assert.Equal("7 0 7", Site.Column("GuestBook", "cms_BoardID", "cms_id between 851 and 853"))
        ' SQLite LIKE treats brackets literally, so the log row written by admin must name
        ' "[851,853]" and then "[7]".
        Assert.Equal(1L, Site.Scalar("select count(*) from cms_Log where cms_des like '%[851,853]%[7]%' and cms_Name='admin'"))
        Assert.Equal("请选择需要移动分类的数据!", Site.Request("club", "ClubSetType", "movetype", "7", "pre_id", ""))
    End Sub

    <Fact>
    Public Sub TemplateClubAddAndEditCategories()
        Assert.Equal(Site.Alert(), Site.Request("club", "TemplateClubAdd", "pre_name", "Sports", "pre_enname", "clubsports", "pre_upid", "0", "pre_sort", "3", "pre_pic", "s.png"))
        ' cms_template defaults to "列表页.html" and the category is created with cms_type 8.
        Assert.Equal("Sports|3|列表页.html|s.png|8", Site.Scalar("select cms_name||'|'||cms_sort||'|'||cms_template||'|'||cms_pic||'|'||cms_type from cms_type where cms_enname='clubsports'"))
        Site.Execute("insert into cms_type(cms_id,cms_name,cms_type) values (861,'e1',8),(862,'e2',8)")
        ' Each pre_ field is a ⒜-joined list whose entries line up with the ids in pre_id by
        ' position, the leading empty entry pairing with id 0; so 861 gets keyword "k" and 862
        ' template "t.html", while 861 with an empty template entry ends up with "列表页.html".
        Assert.Equal(Site.Alert(), Site.Request("club", "TemplateClubEdit", "pre_id", "0,861, 862", "pre_name", "⒜E1⒜E2", "pre_enname", "⒜e1⒜e2", "pre_sort", "⒜4⒜5",
                                        "pre_template", "⒜⒜t.html", "pre_subtemplate", "⒜⒜", "pre_keyword", "⒜k⒜", "pre_des", "⒜⒜", "pre_pic", "⒜⒜"))
        Assert.Equal("E1:e1:4:列表页.html:k E2:e2:5:t.html:", Site.Column("type", "cms_name||':'||cms_enname||':'||cms_sort||':'||cms_template||':'||cms_keyword", "cms_id in (861,862)"))
    End Sub

    <Fact>
    Public Sub TemplateClubHideNoHideAndMove()
        Site.Execute("insert into cms_type(cms_id,cms_name,cms_type) values (871,'h1',8),(872,'h2',8),(873,'h3',8)")
        Assert.Equal(Site.Alert(), Site.Request("club", "TemplateClubHide", "pre_id", "871, 872,873"))
        ' SetConfig turns caching on and returns the prior settings, which the Finally block
        ' writes back so later tests run with the original config even if an assertion fails.
        Dim settings = Site.SetConfig("cacheStart", "1")
        Try
            ' The probe first seeds the club category cache entry, so the check after unhiding
            ' shows the entry as the unhide leaves it.
            Site.Request("/admin/globalprobe", "x", "call", "cache.setCache|Array_ClubType_Lists_All|list")
            Assert.Equal(Site.Alert(), Site.Request("club", "TemplateClubNoHide/872"))
            Assert.Contains("C_array_clubtype_lists_all[taldebex:1][值][taldebex:1][taldebex:2]", Site.Request("/admin/globalprobe", "x", "call", "A_Application"))
        Finally
            File.WriteAllText(Site.ConfigFile, settings)
        End Try
        Assert.Equal("1 0 1", Site.Column("type", "cms_hide", "cms_id between 871 and 873"))
        ' 871 is in the moved list but keeps cms_upid 0, so a category is not made its own parent;
        ' 872 and 873 move under 871.
        Assert.Equal(Site.Alert("已经成功移动分类!"), Site.Request("club", "TemplateClubMove", "pre_upid_to", "871", "pre_id", "871, 872,873"))
        Assert.Equal("0 871 871", Site.Column("type", "cms_upid", "cms_id between 871 and 873"))
    End Sub

    ' A category with children stays, with one alert for each; the others are deleted.
    <Fact>
    Public Sub TemplateClubDelKeepsCategoriesThatHaveChildren()
        Site.Execute("insert into cms_type(cms_id,cms_name,cms_type,cms_upid) values (881,'p',8,0),(882,'c',8,881),(883,'x',8,0),(884,'y',8,0)")
        ' The blocked delete answers with two alerts joined: the children warning, then an empty
        ' one.
        Assert.Equal(Site.Alert("请先删除该分类的子类") & Site.Alert(), Site.Request("club", "TemplateClubDel/881"))
        ' 883 and 884 have no children and are removed, while 881 stays with its child 882.
        Site.Request("club", "TemplateClubDelAll", "pre_id", "883, 884")
        Assert.Equal("881 882", Site.Column("type", "cms_id", "cms_id between 881 and 884"))
    End Sub
End Class
