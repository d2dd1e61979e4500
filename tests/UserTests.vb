Imports Xunit

' The jobs of 007 user, run through the site with a manager's cookies. The copy's settings point
' SMTP_server_address at a local SMTP receiver, which tells what the mail jobs sent.
<Collection("site")>
Public Class UserTests
    Implements IClassFixture(Of SmtpReceiver)
    ''' <summary>
    ''' The site fixture from the collection, and this class's own SMTP receiver.
    ''' </summary>
    Private ReadOnly Site As Site, Smtp As SmtpReceiver

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts with the mail settings
    ''' pointed at the receiver.
    ''' </summary>
    Public Sub New(ByVal site As Site, ByVal smtp As SmtpReceiver)
        Me.Site = site
        Me.Smtp = smtp
        ' SetConfig takes name and value pairs, here the receiver's address and port and the
        ' sender account.
        site.SetConfig("SMTP_server_address", "127.0.0.1:" & smtp.Port, "SMTP_name", "site@localhost")
        ' Drains mail left by earlier tests, so Sent and Take see only this test's mail.
        smtp.Take()
    End Sub

    Private Function Value(ByVal sql As String) As String
        ' Invariant culture keeps decimals as 50.5 rather than a culture's 50,5.
        Return Convert.ToString(Site.Scalar(sql), Globalization.CultureInfo.InvariantCulture)
    End Function

    ' ann (group 71, money 50.5, 30 days from 10 days ago), ben (group 72, money 10, expired), cat (group 71, no address).
    Private Sub AddMembers()
        ' The members and their logs are deleted first, so every test that calls this starts from
        ' the same three rows. ann's 30 days run from ten days ago and are still current, while
        ' ben's 5 days from 2020 are long over.
        Site.Execute("delete from cms_user where cms_id between 7001 and 7003; delete from cms_LogMoney where cms_UserName in ('ann','ben');
            delete from cms_LogPoint where cms_UserName in ('ann','ben'); delete from cms_LogEdays where cms_UserName in ('ann','ben');
            insert into cms_user(cms_id,cms_Name,cms_eMail,cms_GroupID,cms_Money,cms_Point,cms_EDays,cms_BeginDate) values
            (7001,'ann','ann@mail.test',71,50.5,3,30,datetime('now','localtime','-10 days')),(7002,'ben','ben@mail.test',72,10,0,5,'2020-01-01'),(7003,'cat','',71,0,0,0,'2020-01-01')")
    End Sub

    ''' <summary>
    ''' One column, or a || expression, over the three members joined with spaces.
    ''' </summary>
    Private Function Members(ByVal cols As String) As String
        Return Site.Column("user", cols, "cms_id between 7001 and 7003")
    End Function

    ' The recipients of the mails that arrived, and each mail's text.
    Private Function Sent(ByRef texts As String()) As String
        ' Each taken mail is the recipient, a |, then the mail's text. Texts gets the part after
        ' the first | and the result joins the parts before it.
        Dim mails = Smtp.Take()
        texts = mails.Select(Function(m) m.Substring(m.IndexOf("|"c) + 1)).ToArray()
        Return String.Join(" ", mails.Select(Function(m) m.Substring(0, m.IndexOf("|"c))))
    End Function

    <Fact>
    Public Sub UserSaveAddsAMemberAndEditsItKeepingAnEmptyPassword()
        Site.Execute("delete from cms_user where cms_Name in ('dora','dot')")
        ' The hex MD5 of "pw" is 32 characters. Characters 8 to 23 give the 16-character form the
        ' site stores.
        Dim hash = String.Concat(Security.Cryptography.MD5.Create().ComputeHash(Encoding.UTF8.GetBytes("pw")).Select(Function(b) b.ToString("x2"))).Substring(8, 16)
        ' The non-numeric clubgradeid is stored as 0.
        Assert.Equal(Site.Alert("恭喜,dora用户添加成功!"), Site.Request("user", "UserSave/add", "UserName", "dora", "Email", "d@mail.test", "Password", "pw", "GroupID", "3", "clubgradeid", "x"))
        Dim id = Value("select cms_id from cms_user where cms_Name='dora'")
        Assert.Equal("d@mail.test|" & hash & "|3|0", Value("select cms_eMail||'|'||cms_PassWord||'|'||cms_GroupID||'|'||cms_ClubGradeID from cms_user where cms_id=" & id))
        ' An empty Password on edit keeps the old hash, as the next check shows.
        Assert.Equal(Site.Alert("恭喜,dot用户修改成功!"), Site.Request("user", "UserSave/edit/" & id, "UserName", "dot", "Email", "dot@mail.test", "Password", "", "Point", "9", "Money", "2.5", "locked", "1"))
        Assert.Equal("dot|dot@mail.test|" & hash & "|9|2.5|1", Value("select cms_Name||'|'||cms_eMail||'|'||cms_PassWord||'|'||cms_Point||'|'||cms_Money||'|'||cms_Locked from cms_user where cms_id=" & id))
    End Sub

    <Fact>
    Public Sub RenewSaveMovesMoneyInAndOutAndLogsIt()
        AddMembers()
        ' InOrOut 1 adds 9.5 to ann's 50.5, making 60. InOrOut 2 takes out 20, leaving 40.
        Assert.Equal(Site.Alert("操作成功!"), Site.Request("user", "RenewSave/7001", "InOrOut", "1", "Money", "9.5", "PayTime", "2026-03-04", "Remark", "cash"))
        Assert.Equal(Site.Alert("操作成功!"), Site.Request("user", "RenewSave/7001", "InOrOut", "2", "Money", "20", "PayTime", "2026-03-05", "Remark", "refund"))
        ' An empty amount is refused with plain text.
        Assert.Equal("金额比须大于0", Site.Request("user", "RenewSave/7001", "InOrOut", "1", "Money", "", "PayTime", "2026-03-05", "Remark", "x"))
        ' An unknown member id gets the failure alert.
        Assert.Equal(Site.Alert("操作失败!"), Site.Request("user", "RenewSave/7099", "InOrOut", "1", "Money", "5", "PayTime", "2026-03-05", "Remark", "x"))
        Assert.Equal("40.0 10.0 0.0", Members("cms_Money"))
        ' The pay dates are stored with 00:00:00 and the inputer is admin.
        Assert.Equal("9.5:1:2026-03-04 00:00:00:cash:admin 20.0:2:2026-03-05 00:00:00:refund:admin",
                     Site.Column("LogMoney", "cms_Money||':'||cms_IncomeOrPayOut||':'||cms_PayTime||':'||cms_Remark||':'||cms_Inputer", "cms_UserName='ann'"))
    End Sub

    <Fact>
    Public Sub DoAddMoreMakesABatchOfCardsAndAnOnlineCard()
        Site.Execute("delete from cms_UserCard where cms_GroupName in ('Gold','Web','Bad')")
        ' The prefix VIP plus CardNumLen 10 gives VIP and seven digits. PasswordLen 6 gives
        ' six-digit passwords.
        Assert.Equal(Site.Alert("恭喜,生成充值卡成功!"), Site.Request("user", "DoAddMore", "Nums", "3", "CardNumPrefix", "VIP", "CardNumLen", "10", "PasswordLen", "6", "zhtype", "1",
                                                          "money", "50", "ValidNum", "100", "ValidUnit", "1", "EndDate", "2030-12-31", "GroupName", "Gold", "CardType", "0", "GroupID", "2"))
        ' CardType 1 makes one online card without Nums, and its number and password are stored
        ' empty.
        Assert.Equal(Site.Alert("恭喜，在线充值卡已生成！"), Site.Request("user", "DoAddMore", "money", "10", "ValidNum", "5", "ValidUnit", "2", "EndDate", "2030-06-30",
                                                           "GroupName", "Web", "CardType", "1", "AllowGroupID", "1,2"))
        ' The bad EndDate is refused and nothing is written for the Bad group.
        Assert.Equal(Site.Alert("充值截止期限格式不正确!"), Site.Request("user", "DoAddMore", "Nums", "2", "CardNumLen", "8", "PasswordLen", "8", "money", "10", "ValidNum", "5",
                                                            "EndDate", "someday", "GroupName", "Bad", "CardType", "0"))
        Assert.Equal(Site.Alert("生成充值卡数量，必须大于0"), Site.Request("user", "DoAddMore", "Nums", "", "CardNumLen", "8", "PasswordLen", "8", "money", "10", "ValidNum", "5",
                                                             "EndDate", "2030-06-30", "GroupName", "Bad", "CardType", "0"))
        ' An empty ValidNum is refused for the online kind.
        Assert.Equal(Site.Alert("充值卡点数，必须大于0"), Site.Request("user", "DoAddMore", "money", "10", "ValidNum", "", "EndDate", "2030-06-30", "GroupName", "Bad", "CardType", "1"))
        ' Three distinct numbers matching the pattern, with the posted money, group and type, all
        ' unused.
        Assert.Equal("3", Value("select count(distinct cms_CardNum) from cms_UserCard where cms_GroupName='Gold' and cms_CardNum glob 'VIP[0-9][0-9][0-9][0-9][0-9][0-9][0-9]'
                                 and cms_CardPass glob '[0-9][0-9][0-9][0-9][0-9][0-9]' and cms_Money=50 and cms_GroupID=2 and cms_CardType=0 and cms_IsUsed=0"))
        ' Of Web and Bad, only the Web card exists.
        Assert.Equal("||10.0|5.0|2|1,2|2030-06-30|1", Site.Column("UserCard", "cms_CardNum||'|'||cms_CardPass||'|'||cms_Money||'|'||cms_ValidNum||'|'||cms_ValidUnit||'|'||cms_AllowGroupID||'|'||cms_EndDate||'|'||cms_CardType", "cms_GroupName in ('Web','Bad')"))
    End Sub

    <Fact>
    Public Sub UserCardDelDeletesTheListedCards()
        Site.Execute("insert into cms_UserCard(cms_id,cms_CardNum) values (7101,'a'),(7102,'b'),(7103,'c')")
        ' The list takes a space after its comma.
        Assert.Equal(Site.Alert(), Site.Request("user", "UserCardDel", "pre_id", "7101, 7103"))
        ' "7102;x" deletes nothing.
        Assert.Equal(Site.Alert(), Site.Request("user", "UserCardDel", "pre_id", "7102;x"))
        Assert.Equal("7102", Site.Column("UserCard", "cms_id", "cms_id between 7101 and 7103"))
    End Sub

    <Fact>
    Public Sub LockUnLockAndDelUserTakeAnIdList()
        AddMembers()
        ' Lock all three, then unlock 7002 and 7003, which leaves only 7001 locked.
        Assert.Equal(Site.Alert(), Site.Request("user", "Lock/7001,7002,7003"))
        Assert.Equal(Site.Alert(), Site.Request("user", "UnLock/7002, 7003"))
        Assert.Equal("1 0 0", Members("cms_Locked"))
        Assert.Equal(Site.Alert(), Site.Request("user", "DelUser/7001,7003"))
        Assert.Equal("ben", Members("cms_Name"))
    End Sub

    <Fact>
    Public Sub TemplateUserJobsKeepTheMemberCategories()
        ' Member categories are the cms_type 4 rows of cms_type.
        Site.Execute("delete from cms_type where cms_type=4")
        Assert.Equal(Site.Alert(), Site.Request("user", "TemplateUserAdd", "pre_name", "Gold", "pre_enname", "gold", "pre_upid", "0", "pre_sort", "2"))
        Site.Request("user", "TemplateUserAdd", "pre_name", "Silver", "pre_enname", "silver", "pre_upid", "0")
        Dim ids = Site.Column("type", "cms_id", "cms_type=4").Split(" "c)
        ' Same ⒜ format as the admin categories: the leading id 0 takes the empty piece, and
        ' "Gold+" keeps its plus.
        Site.Request("user", "TemplateUserEdit", "pre_id", "0," & ids(0) & ", " & ids(1), "pre_name", "⒜Gold+⒜Silver+", "pre_enname", "⒜g⒜s", "pre_sort", "⒜5⒜6",
                     "pre_template", "⒜⒜", "pre_subtemplate", "⒜⒜", "pre_keyword", "⒜⒜", "pre_des", "⒜⒜", "pre_pic", "⒜⒜")
        Site.Request("user", "TemplateUserHide", "pre_id", ids(0) & ", " & ids(1))
        ' SetConfig answers the settings text before the change, and it is written back below. The
        ' cache is turned on so globalprobe can plant a list under the member category key.
        Dim settings = Site.SetConfig("cacheStart", "1")
        Site.Request("/admin/globalprobe", "x", "call", "cache.setCache|Array_UserType_Lists_All|list")
        Site.Request("user", "TemplateUserNoHide/" & ids(1))
        File.WriteAllText(Site.ConfigFile, settings)
        ' TemplateUserNoHide must have cleared the planted cache entry, so chkCache answers False.
        Assert.Equal("False" & vbLf, Site.Request("/admin/globalprobe", "x", "call", "cache.chkCache|Array_UserType_Lists_All"))
        ' Both are moved under Gold. Gold keeps upid 0 while Silver's upid becomes Gold's id.
        Assert.Equal(Site.Alert("已经成功移动分类！"), Site.Request("user", "TemplateUserMove", "pre_upid_to", ids(0), "pre_id", ids(0) & "," & ids(1)))
        ' Gold stays hidden from the earlier hide call, and Silver was shown again.
        Assert.Equal("Gold+:g:5:1:0 Silver+:s:6:0:" & ids(0), Site.Column("type", "cms_name||':'||cms_enname||':'||cms_sort||':'||cms_hide||':'||cms_upid", "cms_type=4"))
        ' Gold alone is not deleted while Silver is its child, so two rows remain.
        Site.Request("user", "TemplateUserDelAll", "pre_id", ids(0))
        Assert.Equal("2", Value("select count(*) from cms_type where cms_type=4"))
        ' Listing the child before its parent deletes both.
        Site.Request("user", "TemplateUserDelAll", "pre_id", ids(1) & ", " & ids(0))
        Assert.Equal("0", Value("select count(*) from cms_type where cms_type=4"))
    End Sub

    <Fact>
    Public Sub UserGroupSaveAddsAndEditsAndUserGroupDelDeletes()
        Site.Execute("delete from cms_UserGroup where cms_Name like 'Grp%'")
        Assert.Equal(Site.Alert("添加新用户组成功"), Site.Request("user", "UserGroupSave/add", "GroupName", "GrpA", "ChargeType", "2", "PowerList", "a, b", "ValidDays", "30", "GroupSetting1", "5", "GroupSetting18", "txt"))
        ' The undefined ChargeType 9 is stored as 1, per the check below.
        Site.Request("user", "UserGroupSave/add", "GroupName", "GrpB", "ChargeType", "9")
        ' An empty group name is refused with a list-item message.
        Assert.Equal("<br><li>用户组名称不能为空！</li>", Site.Request("user", "UserGroupSave/add", "GroupName", ""))
        Dim a = Value("select cms_id from cms_UserGroup where cms_Name='GrpA'"), b = Value("select cms_id from cms_UserGroup where cms_Name='GrpB'")
        ' PowerList loses its space and Type is 1. GroupSetting is setting 1 followed by
        ' [tag]-separated settings 2 to 30: Range(2, 29) yields 2 to 30, with 18 holding txt and
        ' every unposted one 0.
        Assert.Equal("2|a,b|30|1|5" & String.Concat(Enumerable.Range(2, 29).Select(Function(i) If(i = 18, "[tag]txt", "[tag]0"))), Value("select cms_ChargeType||'|'||cms_PowerList||'|'||cms_ValidDays||'|'||cms_Type||'|'||cms_GroupSetting from cms_UserGroup where cms_id=" & a))
        Assert.Equal(Site.Alert("用户组权限修改成功！"), Site.Request("user", "UserGroupSave/edit/" & a, "GroupName", "GrpA2", "ChargeType", "3"))
        Assert.Equal("GrpA2:3 GrpB:1", Value("select group_concat(cms_Name||':'||cms_ChargeType, ' ') from (select * from cms_UserGroup where cms_id in (" & a & "," & b & ") order by cms_id)"))
        Assert.Equal(Site.Alert(), Site.Request("user", "UserGroupDel/" & b))
        ' Group 0 is refused as a system group.
        Assert.Equal("<br><li>您不能删除系统用户组！</li>", Site.Request("user", "UserGroupDel/0"))
        Assert.Equal("GrpA2", Site.Column("UserGroup", "cms_Name", "cms_Name like 'Grp%'"))
    End Sub

    <Fact>
    Public Sub ClientSaveAndClientDelAllKeepTheClients()
        Site.Execute("delete from cms_Client")
        Assert.Equal(Site.Alert("恭喜,corp.test客户添加成功!"), Site.Request("user", "ClientSave/add", "contact", "Ann", "email", "ann@corp.test", "CompanyWeb", "corp.test", "address", "Main St"))
        Site.Request("user", "ClientSave/add", "contact", "Bo", "email", "bo@firm.test", "CompanyWeb", "firm.test")
        Site.Request("user", "ClientSave/add", "contact", "Cy", "email", "cy@shop.test", "CompanyWeb", "shop.test")
        ' ids(1) is the firm.test client, as the edit's alert confirms.
        Dim ids = Site.Column("Client", "cms_id", "1=1").Split(" "c)
        Assert.Equal(Site.Alert("恭喜,firm.test客户修改成功!"), Site.Request("user", "ClientSave/edit/" & ids(1), "contact", "Bob", "email", "bob@firm.test", "CompanyWeb", "firm.test"))
        Assert.Equal(Site.Alert(), Site.Request("user", "ClientDelAll", "pre_id", ids(0) & ", " & ids(2)))
        ' "…;x" deletes nothing.
        Assert.Equal(Site.Alert(), Site.Request("user", "ClientDelAll", "pre_id", ids(1) & ";x"))
        Assert.Equal("Bob:bob@firm.test:firm.test", Site.Column("Client", "cms_contact||':'||cms_email||':'||cms_CompanyWeb", "1=1"))
    End Sub

    <Fact>
    Public Sub SaveAddScoreAddsPointsAndLogsThem()
        AddMembers()
        ' ann's points go from 3 to 18 and ben's from 0 to 4, each with a log row.
        Assert.Equal(Site.Alert("操作成功!"), Site.Request("user", "SaveAddScore/7001", "Point", "15", "Reason", "contest"))
        Assert.Equal(Site.Alert("操作成功!"), Site.Request("user", "SaveAddScore/7002", "Point", "4", "Reason", "bonus"))
        ' Refusals end with a space.
        Assert.Equal("请输入操作原因 ", Site.Request("user", "SaveAddScore/7002", "Point", "4", "Reason", ""))
        Assert.Equal("找不到指定的用户！ ", Site.Request("user", "SaveAddScore/7099", "Point", "4", "Reason", "x"))
        Assert.Equal("18 4 0", Members("cms_Point"))
        Assert.Equal("ann:1:15:admin:contest ben:1:4:admin:bonus", Site.Column("LogPoint", "cms_UserName||':'||cms_InOrOutFlag||':'||cms_Point||':'||cms_user||':'||cms_descript", "cms_UserName in ('ann','ben')"))
    End Sub

    <Fact>
    Public Sub SaveAddMoneySpendsTheMembersMoneyOnPointsOrDays()
        AddMembers()
        ' ann pays 20.5 of 50.5 for 40 points: money 30, points 3+40=43.
        Assert.Equal(Site.Alert("操作成功!"), Site.Request("user", "SaveAddMoney/7001", "Money", "20.5", "ChargeType", "1", "Point", "40", "Reason", "shop"))
        ' Money 0 still adds 5 days, taking ann from 30 to 35, and writes no money log.
        Assert.Equal(Site.Alert("操作成功!"), Site.Request("user", "SaveAddMoney/7001", "Money", "0", "ChargeType", "2", "Edays", "5", "Reason", "gift"))
        ' ben spends all 10. His days had run out, so EDays becomes 7 instead of 12 and BeginDate
        ' is reset to today.
        Assert.Equal(Site.Alert("操作成功!"), Site.Request("user", "SaveAddMoney/7002", "Money", "10", "ChargeType", "2", "Edays", "7", "Reason", "renew"))
        ' ben has 0 left, so another purchase is refused.
        Assert.Equal(" 该用户的可用资金不足！ ", Site.Request("user", "SaveAddMoney/7002", "Money", "1", "ChargeType", "1", "Point", "5", "Reason", "more"))
        Assert.Equal("30.0:43:35 0.0:0:7 0.0:0:0", Members("cms_Money||':'||cms_Point||':'||cms_EDays"))
        Assert.Equal("1", Value("select count(*) from cms_user where cms_id=7002 and date(cms_BeginDate)=date('now','localtime')"))
        Assert.Equal("ann:20.5:用于兑换点券 ben:10.0:用于兑换有效天数", Site.Column("LogMoney", "cms_UserName||':'||cms_Money||':'||cms_Remark", "cms_UserName in ('ann','ben')"))
        ' Point and day logs in one list. Day-log ids are shifted by 100000 so they sort after all
        ' point logs.
        Assert.Equal("ann:40:shop ann:5:gift ben:7:renew", Value("select group_concat(n, ' ') from (select cms_id, cms_UserName||':'||cms_Point||':'||cms_descript n from cms_LogPoint where cms_UserName in ('ann','ben')
                                                                  union all select cms_id+100000, cms_UserName||':'||cms_Edays||':'||cms_descript from cms_LogEdays where cms_UserName in ('ann','ben') order by 1)"))
    End Sub

    ' Mode 0, template mail: {$MailContent} lists the newest verified articles of the mail classes of the last SendDay days.
    <Fact>
    Public Sub SendMailToAllMembersSendsTheArticleDigestToEveryAddress()
        AddMembers()
        ' Class 71 takes part in mail and 72 does not. Fresh is the only article that is verified,
        ' in a mail class and from the last 30 days.
        Site.Execute("delete from cms_Class where ID in (71,72); delete from cms_ItemInfo where tid in (71,72); insert into cms_Class(ID,MailTF) values (71,1),(72,0);
            insert into cms_ItemInfo(id,title,Fname,tid,Verific,adddate) values (7101,'Fresh','/n/1.html',71,1,datetime('now','localtime','-1 days')),
            (7102,'Other','/n/2.html',72,1,datetime('now','localtime')),(7103,'Stale','/n/3.html',71,1,'2020-01-01'),(7104,'Draft','/n/4.html',71,0,datetime('now','localtime'))")
        ' Every member with an address gets mail, not just the three test rows.
        Dim count = Value("select count(*) from cms_user where cms_eMail<>''"), texts As String() = Nothing
        Assert.Equal(Site.Alert("已发送" & count & "封邮件!"), Site.Request("user", "SendMailSave/0", "title", "Digest", "sendtype", "2", "SendDay", "30", "sendername", "Team", "mailtemplate", "<ul>{$MailContent}</ul>"))
        Dim tos = Sent(texts).Split(" "c)
        Assert.Equal(CInt(count), tos.Length)
        Assert.Contains("ann@mail.test", tos)
        ' Every mail holds the filled template after a CRLF, listing Fresh alone.
        Assert.All(texts, Sub(t) Assert.Contains(vbCrLf & "<ul><li><a href=""/n/1.html"">Fresh</a></li></ul>", t))
        ' An empty title is refused and no mail goes out.
        Assert.Equal("请填写邮件的主题和内容!", Site.Request("user", "SendMailSave/0", "title", "", "sendtype", "1", "Content", "x"))
        Assert.Empty(Smtp.Take())
    End Sub

    <Fact>
    Public Sub SendMailToGroupsSendsToTheirMembers()
        AddMembers()
        Dim texts As String() = Nothing
        ' Of groups 71 and 73, only ann in 71 has an address, because cat's is empty, so one mail
        ' is sent.
        Assert.Equal(Site.Alert("已发送1封邮件!"), Site.Request("user", "SendMailSave/1", "GroupID", "71, 73", "title", "Hello", "sendtype", "1", "Content", "<b>group</b>"))
        Assert.Equal("ann@mail.test", Sent(texts))
        Assert.Contains("<b>group</b>", texts(0))
        ' A non-number in the group list is refused.
        Assert.Equal("请正确选取相应的用户组。", Site.Request("user", "SendMailSave/1", "GroupID", "71,x", "title", "Hello", "sendtype", "1", "Content", "x"))
        Assert.Empty(Smtp.Take())
    End Sub

    <Fact>
    Public Sub SendMailToNamedMembersSkipsUnknownNamesAndAttachesTheFile()
        AddMembers()
        File.WriteAllText(Path.Combine(Site.Root, "note.txt"), "attached words")
        Dim texts As String() = Nothing
        ' nobody is not a member and cat has no address, so two mails go out.
        Assert.Equal(Site.Alert("已发送2封邮件!"), Site.Request("user", "SendMailSave/2", "InceptEmail", "members", "inceptUser", "ann,nobody,ben,cat", "title", "Hi", "sendtype", "1", "Content", "For you", "sendername", "Boss", "sendfile", "/note.txt"))
        Assert.Equal("ann@mail.test ben@mail.test", Sent(texts))
        ' The From header uses sendername and SMTP_name, and the attached file's words appear in
        ' each text.
        Assert.All(texts, Sub(t) Assert.True(t.Contains("From: ""Boss"" <site@localhost>") AndAlso t.Contains("For you") AndAlso t.Contains("attached words")))
    End Sub

    <Fact>
    Public Sub SendMailToAddressesSendsToEachAndAnswers100()
        Dim texts As String() = Nothing
        ' Mode 3 answers 100 as plain text.
        Assert.Equal("100", Site.Request("user", "SendMailSave/3", "title", "Note", "content", "<p>Hi</p>", "sendername", "Me", "InceptEmail", "x1@mail.test,x2@mail.test"))
        Assert.Equal("x1@mail.test x2@mail.test", Sent(texts))
        Assert.All(texts, Sub(t) Assert.Contains("<p>Hi</p>", t))
        ' Mode 3 refusals start with err|.
        Assert.Equal("err|请填写待发送的邮件地址!", Site.Request("user", "SendMailSave/3", "title", "Note", "content", "x", "InceptEmail", ""))
    End Sub

    ' Mode 4 sends two clients a batch, to those last sent on or before sendtime, and answers the progress.
    <Fact>
    Public Sub SendMailToClientsGoesInBatchesUntilNoneIsLeft()
        ' c4 was sent to today, after sendtime, so only c1 to c3 qualify.
        Site.Execute("delete from cms_Client; insert into cms_Client(cms_email,cms_sendtime) values ('c1@mail.test','2020-01-01'),('c2@mail.test','2020-02-01'),('c3@mail.test','2020-03-01'),('c4@mail.test',datetime('now','localtime'))")
        Dim texts As String() = Nothing
        ' Two of the three sent: 2/3 gives 67. The next batch sends the third and answers 100.
        Assert.Equal("67", Site.Request("user", "SendMailSave/4/1", "title", "Offer", "content", "Deal", "sendername", "Sales", "sendtime", "2020-06-01"))
        Assert.Equal("100", Site.Request("user", "SendMailSave/4/2", "title", "Offer", "content", "Deal", "sendername", "Sales", "sendtime", "2020-06-01"))
        ' The third call finds no client left to send to.
        Assert.Equal("err|查询结果无一条记录。", Site.Request("user", "SendMailSave/4/3", "title", "Offer", "content", "Deal", "sendername", "Sales", "sendtime", "2020-06-01"))
        Assert.Equal("c1@mail.test c2@mail.test c3@mail.test", Sent(texts))
        ' Each sent client is stamped with the sender account and today's date.
        Assert.Equal("3", Value("select count(*) from cms_Client where cms_sendemail='site@localhost' and date(cms_sendtime)=date('now','localtime')"))
        ' A sendtime of today is refused.
        Assert.Equal("err|最近发送日期必须小于当天日期", Site.Request("user", "SendMailSave/4/1", "title", "Offer", "content", "Deal", "sendtime", Date.Today.ToString("yyyy-MM-dd")))
    End Sub

    <Fact>
    Public Sub SendMailToClientsStopsAfter490MailsOfTheAccountToday()
        ' 491 clients already sent today from this account, more than 490. A qualifying address is
        ' added to show the limit holds anyway.
        Site.Execute("delete from cms_Client; with recursive n(i) as (select 1 union all select i+1 from n where i<491)
            insert into cms_Client(cms_email,cms_sendemail,cms_sendtime) select 'x'||i||'@mail.test','site@localhost',datetime('now','localtime') from n;
            insert into cms_Client(cms_email,cms_sendtime) values ('late@mail.test','2020-01-01')")
        Assert.Equal("err|490个邮件（site@localhost）已发送完成，请换发送邮件！", Site.Request("user", "SendMailSave/4/1", "title", "Offer", "content", "Deal", "sendtime", "2020-06-01"))
        Assert.Empty(Smtp.Take())
    End Sub

    ' With no SMTP server to take them, no mail is counted as sent and no subscriber is marked as sent.
    <Fact>
    Public Sub SendMailTellsOfMailsThatDidNotGoOut()
        AddMembers()
        Site.Execute("delete from cms_books; insert into cms_books(m_mail,m_ID,m_hide,m_send) values ('s1@mail.test',1,0,0)")
        ' Nothing listens on port 1, so every send fails.
        Site.SetConfig("SMTP_server_address", "127.0.0.1:1")
        Assert.Equal(Site.Alert("已发送0封邮件!"), Site.Request("user", "SendMailSave/1", "GroupID", "71", "title", "Hello", "sendtype", "1", "Content", "x"))
        Assert.Equal(Site.Alert("已发送0封邮件!"), Site.Request("user", "SendMailSave/2", "InceptEmail", "members", "inceptUser", "ann", "title", "Hi", "sendtype", "1", "Content", "x"))
        Assert.Equal("err|x1@mail.test发送失败！", Site.Request("user", "SendMailSave/3", "title", "Note", "content", "x", "InceptEmail", "x1@mail.test"))
        ' A mode 100 failure has no err| prefix.
        Assert.Equal("s1@mail.test发送失败！", Site.Request("user", "SendMailSave/100/1/News/a/b/c/d.html", "mailtemplate", "<p>Weekly</p>"))
        ' The subscriber is left unmarked.
        Assert.Equal("0", Value("select m_send from cms_books"))
    End Sub

    ' Mode 100 sends five unsent subscribers a request; the reloads (GET) reuse the content posted first.
    <Fact>
    Public Sub SendMailToSubscribersGoesInBatchesOfFive()
        ' Six subscribers qualify. hid is hidden and done was already sent.
        Site.Execute("delete from cms_books; insert into cms_books(m_mail,m_ID,m_hide,m_send) values ('s1@mail.test',1,0,0),('s2@mail.test',2,0,0),('s3@mail.test',3,0,0),
            ('s4@mail.test',4,0,0),('s5@mail.test',5,0,0),('s6@mail.test',6,0,0),('hid@mail.test',7,1,0),('done@mail.test',8,0,1)")
        Dim texts As String() = Nothing
        Dim first = Site.Request("user", "SendMailSave/100/1/News/a/b/c/d.html", "mailtemplate", "<p>Weekly</p>")
        ' The first batch sends the highest ids first, s6 down to s2, then shows page 1 of 2 and
        ' the total of 6.
        Assert.StartsWith("s6@mail.test已发送！<br/>s5@mail.test已发送！<br/>s4@mail.test已发送！<br/>s3@mail.test已发送！<br/>s2@mail.test已发送！<br/><br>1/2 共6", first)
        Assert.Contains("location.href='?SendMailSave/100/2/News/a/b/c/d.html'", first)
        ' A reload with no fields still sends s1 with the content posted first.
        Assert.StartsWith("s1@mail.test已发送！<br/>", Site.Request("user", "SendMailSave/100/2/News/a/b/c/d.html"))
        Assert.Equal("已发送完成", Site.Request("user", "SendMailSave/100/3/News/a/b/c/d.html"))
        Assert.Equal("s1@mail.test s2@mail.test s3@mail.test s4@mail.test s5@mail.test s6@mail.test", Sent(texts))
        ' The subject comes from the News path segment.
        Assert.All(texts, Sub(t) Assert.Contains("Subject: News" & vbCrLf, t))
        Assert.All(texts, Sub(t) Assert.Contains("<p>Weekly</p>", t))
        ' Only the hidden subscriber is left unsent.
        Assert.Equal("hid@mail.test", Value("select group_concat(m_mail) from cms_books where m_send=0"))
    End Sub
End Class
