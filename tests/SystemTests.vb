Imports Xunit

' The jobs of 005 system, run through the site with a manager's cookies.
<Collection("site")>
Public Class SystemTests
    ''' <summary>
    ''' xUnit injects this fixture of the "site" collection, so every class in that collection
    ''' shares one site and none of them run in parallel with each other.
    ''' </summary>
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' Reads a file under the site's inc folder as text, so a test can check what a save job wrote
    ''' there.
    ''' </summary>
    Private Function Inc(ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(Site.Root, "inc", name))
    End Function

    ' The settings form posts the site's own values; the file is put back afterwards.
    <Fact>
    Public Sub ConfigEditRewritesTheSettingsKeepsCDIRNAMEAndWritesTheRewriteRules()
        ' before holds the settings file's text. Its values are read back into the form below, and
        ' Finally writes it back.
        Dim config = Site.ConfigFile, before = File.ReadAllText(config)
        Try
            ' The form is a flat list of alternating field names and values, the shape
            ' Site.Request takes after the handler and job names.
            Dim form As New List(Of String) From {"sitename", "Renamed", "RunMode", "forgedStatic", "waterlocation", "3", "TablePre", "cms_", "channeldirname1", "vlist", "filesuffix", ".html"}
            For Each key In {"sitePath", "databaseType", "accessFilePath", "templateFileFolder", "defaultTemplate", "cacheStart", "cacheTime", "MakeFileSet", "newsRunMode", "adfolder", "IsCacheSearch", "CacheSearchTime"}
                ' The job rewrites the whole file, so each remaining setting is posted with its
                ' current value. With Multiline, ^ matches at any line start, and the group takes
                ' what follows key= and an optional quote, up to a quote, apostrophe or line
                ' break. For example, a line cacheTime="60" gives 60. A missing key gives an empty
                ' group, so an empty value is posted.
                form.AddRange({key, Regex.Match(before, "^" & key & "=""?([^""'\r\n]*)", RegexOptions.Multiline).Groups(1).Value})
            Next
            ' A success comes back as the site's alert script wrapping the message, which
            ' Site.Alert builds for comparison.
            Assert.Equal(Site.Alert("配置修改成功"), Site.Request("system", "ConfigEdit", form.ToArray()))
            Dim now = File.ReadAllText(config)
            Assert.Contains("siteName=""Renamed""", now)
            Assert.Contains("waterMarkLocation=""3""", now)
            ' CDIRNAME is not among the posted fields, yet the rewritten file must still carry it
            ' with the value admin.
            Assert.Contains("CDIRNAME=""admin""", now)
            ' channeldirname1=vlist with filesuffix .html must produce a rule in httpd.ini that
            ' maps /vlist/<number> with an optional _<number> to /video/.
            Assert.Contains("RewriteRule /vlist/(\d+)(?:_(\d+))?\.html /video/", File.ReadAllText(Path.Combine(Site.Root, "httpd.ini")))
            ' After the rewrite, a request to another handler must still get its plain OK answer.
            Assert.Equal("OK", Site.Request("ajax", "action=proxy&result=false"))
        Finally
            ' This runs even when an assertion fails, so later tests see the site's own settings.
            File.WriteAllText(config, before)
        End Try
    End Sub

    <Fact>
    Public Sub ClearSearchRemovesTheCacheFolder()
        ' A cached page two levels down and a search page at the top of admin. The job must remove
        ' the whole admin folder, not just its files.
        Dim cached = Path.Combine(Site.Root, "admin", "admin", "系统_基本配置.html")
        Directory.CreateDirectory(Path.GetDirectoryName(cached))
        File.WriteAllText(cached, "old")
        File.WriteAllText(Path.Combine(Site.Root, "admin", "search.html"), "old")
        Assert.Equal(Site.Alert("清空缓存目录成功"), Site.Request("system", "ClearSearch"))
        Assert.False(Directory.Exists(Path.Combine(Site.Root, "admin")))
    End Sub

    <Fact>
    Public Sub PayMentPlatSaveDoSaveAndDisabledEditThePlatforms()
        ' Three platforms with ids above 900, kept apart from the site's own rows, with order ids
        ' 1 to 3.
        Site.Execute("insert into cms_PaymentPlat(cms_id,cms_Name,cms_OrderID) values (901,'a',1),(902,'b',2),(903,'c',3)")
        ' PayMentPlatSave/902 edits only row 902. The apostrophe in the name checks that it is
        ' stored as posted, and the empty RateByUser must read back as 0.
        Assert.Equal(Site.Alert("保存成功!"), Site.Request("system", "PayMentPlatSave/902", "PlatName", "B'2", "Note", "n", "AccountID", "acc", "MD5Key", "k", "Rate", "1.5", "isdisabled", "1", "PlatReg", "http://r", "RateByUser", ""))
        ' SQLite's || joins all saved columns into one string, so a single comparison covers every
        ' field.
        Assert.Equal("B'2|n|acc|k|1.5|1|0|http://r", Site.Scalar("select cms_Name||'|'||cms_des||'|'||cms_AccountID||'|'||cms_MD5Key||'|'||cms_Rate||'|'||cms_IsDisabled||'|'||cms_RateByUser||'|'||cms_PlatReg from cms_PaymentPlat where cms_id=902"))
        ' DoSave reads per-row fields named OrderID<id> and IsDisabled<id>. Only 903's checkbox is
        ' posted, as "on", and IsDefault names 902.
        Assert.Equal(Site.Alert(), Site.Request("system", "PayMentPlatDoSave", "IsDefault", "902", "OrderID901", "30", "OrderID902", "10", "OrderID903", "20", "IsDisabled903", "on"))
        ' Every row takes its posted order and only 903 is disabled. IsDefault reads 902 on all
        ' three rows. Site.Column joins the values with spaces.
        Assert.Equal("901:30:0:902 902:10:0:902 903:20:1:902", Site.Column("PaymentPlat", "cms_id||':'||cms_OrderID||':'||cms_IsDisabled||':'||cms_IsDefault", "cms_id>900"))
        ' The path carries 1 and the row id 901. The check below expects row 901's IsDisabled to
        ' be 1 afterwards.
        Assert.Equal(Site.Alert("恭喜,操作成功！ "), Site.Request("system", "PayMentPlatDisabled/1/901"))
        ' Scalar gives SQLite integers as Long, hence 1L rather than 1.
        Assert.Equal(1L, Site.Scalar("select cms_IsDisabled from cms_PaymentPlat where cms_id=901"))
    End Sub

    <Fact>
    Public Sub APISaveWritesTheEscapedSettingsRow()
        ' The app key holds < and " so the test can see how they are written to the file.
        Assert.Equal(Site.Alert("恭喜您！保存设置成功。 "), Site.Request("system", "APISave", "API_QQEnable", "1", "API_QQAppId", "100", "API_QQAppKey", "a<b""c", "API_Deliveryapi", "kd"))
        ' The row is a z:row element with lowercased attribute names. The < and " come out as &lt;
        ' and &quot;, and the unposted api_qqcallback is written empty.
        Assert.Contains("<z:row api_qqenable=""1"" api_qqappid=""100"" api_qqappkey=""a&lt;b&quot;c"" api_qqcallback=""""", Inc(Path.Combine("API", "api.config")))
    End Sub

    <Fact>
    Public Sub SMSSaveWritesSMSConfig()
        ' The ID carries & so the file must escape it to load as XML at all.
        Assert.Equal(Site.Alert("保存成功"), Site.Request("system", "SMSSave", "Enable", "1", "ID", "sms&id", "pwd", "p", "userReg", "1", "Paycomplete", "0"))
        Dim xml As New XmlDocument
        xml.LoadXml(Inc("SMS.config"))
        ' local-name() finds the row element whatever prefix it has. After parsing, the attribute
        ' reads back as the original sms&id.
        Assert.Equal("sms&id", xml.SelectSingleNode("//*[local-name()='row']/@ID").Value)
    End Sub

    <Fact>
    Public Sub MallsetBbsAndMemberConfigSaveKeepEveryPostedField()
        For Each name In {"Mallset", "bbsConfig", "MemberConfig"}
            ' Title carries < and >, and "a b" has a space, which is not allowed in an XML name.
            Assert.Equal(Site.Alert("保存成功"), Site.Request("system", name & "Save", "Open", "1", "Title", name & " <1>", "a b", "x"))
            Dim xml As New XmlDocument
            xml.LoadXml(Inc(name & ".config"))
            Dim row = xml.SelectSingleNode("//*[local-name()='row']")
            ' XmlConvert.EncodeLocalName turns "a b" into a_x0020_b, the name the job must store
            ' that field under. The expected string for Mallset is "1|Mallset <1>|x".
            Assert.Equal("1|" & name & " <1>|x", row.Attributes("Open").Value & "|" & row.Attributes("Title").Value & "|" & row.Attributes(XmlConvert.EncodeLocalName("a b")).Value)
        Next
    End Sub

    <Fact>
    Public Sub ManagerSaveAddsAndEditsAccountsAndSaysWhatIsWrong()
        ' pre_level is posted as "1, 2" and the check below expects it stored as 1,2 without the
        ' space.
        Assert.Equal(Site.Alert("添加成功"), Site.Request("system", "ManagerSave", "pre_username", "bob", "pre_pwd", "p1", "pre_pwd2", "p1", "pre_level", "1, 2", "pre_state", "1"))
        ' An add with no level or state still succeeds.
        Assert.Equal(Site.Alert("添加成功"), Site.Request("system", "ManagerSave", "pre_username", "carl", "pre_pwd", "p1", "pre_pwd2", "p1"))
        ' Refusals come back as plain text rather than an alert script. Here the cause is the name
        ' bob, which is already taken.
        Assert.Equal("已经存在此管理员，请更换名称", Site.Request("system", "ManagerSave", "pre_username", "bob", "pre_pwd", "p", "pre_pwd2", "p"))
        Assert.Equal("两次输入的密码不一致", Site.Request("system", "ManagerSave", "pre_username", "dan", "pre_pwd", "p1", "pre_pwd2", "p2"))
        Assert.Equal("用户名和密码不能为空", Site.Request("system", "ManagerSave", "pre_username", "", "pre_pwd", "p1", "pre_pwd2", "p1"))
        Dim bob = Site.Scalar("select cms_id from cms_manager where cms_username='bob'")
        ' The password is stored in the form the site's own MD5 helper gives, so the expected
        ' value calls that same helper.
        Assert.Equal("bob|" & New MainClass.MainClass_Fun().MD5("p1") & "|1,2|1", Site.Scalar("select cms_username||'|'||cms_pwd||'|'||cms_level||'|'||cms_state from cms_manager where cms_id=" & bob))
        ' Renaming bob to carl, another account's name, gets the same duplicate refusal on edit.
        Assert.Equal("已经存在此管理员，请更换名称", Site.Request("system", "ManagerSave/edit", "pre_id", bob.ToString(), "pre_username", "carl", "pre_pwd", "p", "pre_pwd2", "p"))
        ' The edit changes name, password, level and state in place. The next check reads the same
        ' id.
        Assert.Equal(Site.Alert("编辑成功"), Site.Request("system", "ManagerSave/edit", "pre_id", bob.ToString(), "pre_username", "bobby", "pre_pwd", "p9", "pre_pwd2", "p9", "pre_level", "5", "pre_state", "0"))
        Assert.Equal("bobby|" & New MainClass.MainClass_Fun().MD5("p9") & "|5|0", Site.Scalar("select cms_username||'|'||cms_pwd||'|'||cms_level||'|'||cms_state from cms_manager where cms_id=" & bob))
        ' The refused adds (mismatched passwords and empty name) must leave no row behind.
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_manager where cms_username='dan' or cms_username=''"))
    End Sub

    <Fact>
    Public Sub ManagerDelAndDelAllNeverDeleteTheCallersOwnAccount()
        ' The caller's own account is id 1, as the self-delete refusal below shows. The three rows
        ' at 911 to 913 are the ones meant to go.
        Site.Execute("insert into cms_manager(cms_id,cms_username) values (911,'m1'),(912,'m2'),(913,'m3')")
        ' The cached account list page that a successful delete must remove.
        Dim cached = Path.Combine(Site.Root, "admin", "admin", "系统_糸统账号管理.html")
        Directory.CreateDirectory(Path.GetDirectoryName(cached))
        File.WriteAllText(cached, "old list")
        Assert.Equal(Site.Alert("不能删除自身"), Site.Request("system", "ManagerDel/1"))
        Assert.Equal(Site.Alert(), Site.Request("system", "ManagerDel/911"))
        Assert.False(File.Exists(cached))
        ' With the False argument, the job answers the no-permission text instead of an alert, and
        ' 912 stays until the next call.
        Assert.Equal("没有权限,请先登录!", Site.Request("system", "ManagerDelAll", False, "pre_id", "912"))
        ' The list names 1 with odd spacing. The check below shows 1 kept while 912 and 913 are
        ' deleted.
        Assert.Equal(Site.Alert(), Site.Request("system", "ManagerDelAll", "pre_id", "1, 912,913"))
        ' Of id 1 and the ids above 900, only 1 is left.
        Assert.Equal("1", Site.Column("manager", "cms_id", "cms_id=1 or cms_id>900"))
    End Sub

    <Fact>
    Public Sub TemplateAdminJobsAddEditHideAndMoveAdminCategories()
        Assert.Equal(Site.Alert(), Site.Request("system", "TemplateAdminAdd", "pre_name", "Root", "pre_enname", "aroot", "pre_upid", "0", "pre_sort", "2", "pre_description", "d"))
        Site.Request("system", "TemplateAdminAdd", "pre_name", "Other", "pre_enname", "aother")
        ' The add answers no id, so each category is found again by its enname.
        Dim root = CStr(Site.Scalar("select cms_id from cms_type where cms_enname='aroot'")), other = CStr(Site.Scalar("select cms_id from cms_type where cms_enname='aother'"))
        ' Each edit field holds one value per id, every value preceded by ⒜. pre_id "0,root,other"
        ' pairs with "⒜Root2⒜Other2" split on ⒜, which gives "", Root2 and Other2. Root's empty
        ' template comes back as the default seen in the final check, while other gets l.html.
        Assert.Equal(Site.Alert(), Site.Request("system", "TemplateAdminEdit", "pre_id", "0," & root & "," & other, "pre_name", "⒜Root2⒜Other2", "pre_enname", "⒜aroot⒜aother", "pre_sort", "⒜5⒜7",
                                        "pre_template", "⒜⒜l.html", "pre_subtemplate", "⒜⒜", "pre_keyword", "⒜⒜", "pre_des", "⒜dd⒜", "pre_pic", "⒜⒜"))
        ' Both are hidden, then other alone is shown again, so root ends with hide 1 and other
        ' with 0.
        Assert.Equal(Site.Alert(), Site.Request("system", "TemplateAdminHide", "pre_id", root & ", " & other))
        Assert.Equal(Site.Alert(), Site.Request("system", "TemplateAdminNoHide/" & other))
        ' Both are moved under root. Root keeps upid 0 while other's upid becomes root's id.
        Assert.Equal(Site.Alert("已经成功移动分类"), Site.Request("system", "TemplateAdminMove", "pre_id", other & "," & root, "pre_upid_to", root))
        Assert.Equal("Root2:0:5:1:列表页.html:dd:3 Other2:" & root & ":7:0:l.html::3", Site.Column("type", "cms_name||':'||cms_upid||':'||cms_sort||':'||cms_hide||':'||cms_template||':'||cms_des||':'||cms_type", "cms_enname in ('aroot','aother')"))
    End Sub

    <Fact>
    Public Sub TemplateAdminDelKeepsACategoryWithChildren()
        Site.Execute("insert into cms_type(cms_id,cms_name,cms_type,cms_upid) values (921,'p',3,0),(922,'c',3,921),(923,'x',3,0)")
        ' The refusal alert is followed by a second, empty alert in the same response.
        Assert.Equal(Site.Alert("请先删除该分类的子类") & Site.Alert(), Site.Request("system", "TemplateAdminDel/921"))
        ' 922 and 923 are deleted here, and 921 stays because it was not listed.
        Assert.Equal(Site.Alert(), Site.Request("system", "TemplateAdminDelAll", "pre_id", "922, 923"))
        Assert.Equal("921", Site.Column("type", "cms_id", "cms_id between 921 and 923"))
    End Sub
End Class
