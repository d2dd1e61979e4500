Imports Xunit

' The MainClass_Global (009) calls the admin pages make, each made inside a request to a page one
' level below the root (tests/GlobalProbe.vb) on data the test writes.
<Collection("site")>
Public Class GlobalTests
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    ' The lines that the calls ("Name|arg|arg...") returned, made in one request with the given query.
    Private Function Calls(ByVal query As String, ByVal ParamArray names() As String) As String()
        Return Split(Site.Request("/admin/globalprobe", query, names.SelectMany(Function(n) {"call", n}).ToArray()), vbLf)
    End Function

    ' On files of the test's own (probe/ and a custom page, deleted again), beside those the site ships.
    <Fact>
    Public Sub TemplateFolderAndFileListsShowTheTemplateFolder()
        Directory.CreateDirectory(Site.TemplateFile("probe", "sub"))
        File.WriteAllText(Site.TemplateFile("probe", "globalself.html"), "<textarea>x</textarea>")
        File.WriteAllText(Site.TemplateFile("html", "自定义", "probe.html"), "")
        Dim r = Calls("x", "TemplateFolderOption", "GetCustomList", "AreaTemplateFile|../template/default/probe/", "lastLevelPath|..*template*default*", "lastLevelPath|..*")
        File.Delete(Site.TemplateFile("html", "自定义", "probe.html"))
        Assert.Equal("<option value='default' selected>default</option>", r(0))
        Assert.Contains("<option value='probe.html'>probe.html</option>", r(1))
        Assert.Matches("^globalself.html\[taldebex:1\]html\[taldebex:1\]22B\[taldebex:1\][^\[]+\[taldebex:1\]..\*template\*default\*probe\*globalself.html\[taldebex:1\]html.gif\[taldebex:1\]自定义模板\[taldebex:2\]$", r(2))
        Assert.Equal({"..*template*", ""}, r.Skip(3).Take(2))
        Assert.Matches("^sub\[taldebex:1\]文件夹\[taldebex:1\]0B\[taldebex:1\][^\[]+\[taldebex:1\]..\*template\*default\*probe\*sub\*\[taldebex:2\]$", Calls("x/x/..*template*default*probe*", "AreaTemplateFolder|../template/")(0))
        Assert.Equal("<textarea>x[/textarea]", Calls("x/x/..*template*default*probe*globalself.html.html", "TemplateEdit|")(0))
        ' The editor opens files of the template folder only; a file without an extension is listed as any other file.
        Assert.Equal("操作被禁止", Calls("x/x/..*inc*inc.config.html", "TemplateEdit|")(0))
        File.WriteAllText(Site.TemplateFile("probe", "sub", "README"), "")
        Assert.EndsWith("[taldebex:1]file.gif[taldebex:1]其它文件[taldebex:2]", Calls("x", "AreaTemplateFile|../template/default/probe/sub/")(0))
    End Sub

    ' The collector's rule lists: the kinds' folders, and each rule file with the name, source and site its JSON gives.
    <Fact>
    Public Sub CollectRuleListsShowTheFoldersAndTheRules()
        Directory.CreateDirectory(Site.TemplateFile("collect", "items", "probe"))
        File.WriteAllText(Site.TemplateFile("collect", "items", "probe", "r1.txt"), "{""itemname"":""Rule one"",""playfrom"":""flv"",""siteurl"":""http://127.0.0.1/""}")
        Dim r = Calls("x", "CollectNewsTemplateFolder|items/", "CollectNewsTemplateFile|items/probe/")
        Directory.Delete(Site.TemplateFile("collect", "items", "probe"), True)
        Assert.Contains("probe[taldebex:1]文件夹[taldebex:1]", r(0))
        Assert.Matches("^r1.txt\[taldebex:1\]txt\[taldebex:1\]\d+B\[taldebex:1\][^\[]+\[taldebex:1\]../template/default/collect/items/probe/r1.txt\[taldebex:1\]Rule\[空格\]one\[taldebex:1\]flv\[taldebex:1\]http://127.0.0.1/\[taldebex:2\]$", r(1))
    End Sub

    ' The backups list gives each file with the path that restore and delall take.
    <Fact>
    Public Sub BaseListsTheBackups()
        Directory.CreateDirectory(Site.TemplateFile("config", "databasebak"))
        File.WriteAllText(Site.TemplateFile("config", "databasebak", "20200101000000_bak.asp"), "12345")
        Dim r = Calls("x", "base")(0)
        File.Delete(Site.TemplateFile("config", "databasebak", "20200101000000_bak.asp"))
        Assert.Matches("^20200101000000_bak.asp\[taldebex:1\]asp\[taldebex:1\]5B\[taldebex:1\][^\[]+\[taldebex:1\]../../template/default/config/databasebak/20200101000000_bak.asp\[taldebex:2\]$", r)
    End Sub

    <Fact>
    Public Sub ObjTestFindsTheComponentsThatCanBeCreated()
        Assert.Equal({"False", "False", "False", "True"}, Calls("x", "ObjTest|Scripting.FileSystemObject|0", "ObjTest|Scripting.Dictionary|0", "ObjTest|WScript.Shell|0", "ObjTest|No.Such|0").Take(4))
    End Sub

    Private Function Rows(ByVal list As String) As String()
        Return Split(list, "[taldebex:2]")
    End Function

    <Fact>
    Public Sub ServerStateListsApplicationSessionServerAndEnvironment()
        Dim r = Site.Request("/admin/globalprobe", "x", "session", "Verifycode=True", "call", "cache.setCache|Menu|the menu", "call", "clearCache|Other",
                             "call", "A_Application", "call", "S_Session", "call", "SessionCount", "call", "Verifycode", "call", "ServerName", "call", "S_ServerVariables", "call", "wsslist").Split(vbLf(0))
        Assert.Matches("C_menu\[taldebex:1\]\[值\]\[taldebex:1\]\d", r(2))
        Assert.Contains("C_other[taldebex:1][值][taldebex:1][taldebex:2]", r(2))
        Assert.Equal({"Verifycode[taldebex:1]True[taldebex:2]", "1", "True", "名称 127.0.0.1 (IP:127.0.0.1) 端口:" & Site.Port}, r.Skip(3).Take(4))
        Assert.Contains("SERVER_PORT[taldebex:1]" & Site.Port, Rows(r(7)))
        Assert.Contains("PATH[taldebex:1]" & Environment.GetEnvironmentVariable("PATH"), Rows(r(8)))
    End Sub

    ' The SMS and API settings files and the menu, as the site ships them (empty) and as 005 system's
    ' SMSSave and APISave write them, read into the page's attributes; appl_path is the web root.
    <Fact>
    Public Sub SmsAndApiSettingsAreReadIntoTheAttributes()
        For Each shipped In {"inc/SMS.config", "inc/API/api.config", "template/default/config/selfmenu.xml"}
            File.Copy(Path.Combine(Site.Repo, "web", shipped), Path.Combine(Site.Root, shipped), True)
        Next
        Assert.Equal({"", "", "", "", "", Site.Root & "/"}, Calls("x", "AdminReplaceSMS", "getAttr|smsid", "AdminReplaceAPI", "getAttr|api_qqappid", "getSelfMenu", "appl_path").Take(6))
        Site.Request("system", "SMSSave", "Enable", "1", "ID", "acct7", "pwd", "pw", "userReg", "0", "Paycomplete", "1")
        Site.Request("system", "APISave", "API_QQAppId", "qq42", "API_SinaKey", "s&k")
        Assert.Equal({"", "acct7", "1", "", "qq42", "s&k", ""}, Calls("x", "AdminReplaceSMS", "getAttr|smsid", "getAttr|smspaycomplete", "AdminReplaceAPI", "getAttr|api_qqappid", "getAttr|API_SinaKey", "getAttr|api_alipaykey").Take(7))
    End Sub

    ' The menu file as 014 common's modifyMenu writes it.
    <Fact>
    Public Sub GetSelfMenuListsTheSavedMenu()
        File.WriteAllText(Site.TemplateFile("config", "selfmenu.xml"), "<?xml version=""1.0"" encoding=""utf-8""?><taldebex><menulist><menu><name><![CDATA[Home page]]></name><link><![CDATA[/index.html]]></link></menu>" &
                          "<menu><name><![CDATA[News]]></name><link><![CDATA[/news/]]></link></menu></menulist></taldebex>")
        Assert.Equal("Home&nbsp;page[taldebex:1]/index.html[taldebex:2]News[taldebex:1]/news/", Calls("x", "getSelfMenu")(0))
    End Sub

    ' The segments saved through 013 tool, listed with their edit and delete links, one of them by Arr(2).
    <Fact>
    Public Sub TextSegmentsListTheSavedSegments()
        File.WriteAllText(Site.TemplateFile("config", "textsegment.xml"), "<?xml version=""1.0"" encoding=""utf-8"" ?><root></root>")
        Assert.Equal("读取数据失败,内容可能已被删除,请刷新页面", Calls("TextSegment/list/1.html", "getTextsegment")(0))
        Site.Request("tool", "SaveTextSegment", "newtxt", "first")
        Site.Request("tool", "SaveTextSegment", "newtxt", "it's second")
        Dim r = Calls("TextSegment/list/2.html", "textsegmentarea", "getTextsegment", "getTextsegments")
        Assert.Equal("<tr><td>1.</td><td>first</td><td><a href='?TextSegment/list/1.html#newtxt'>修改</a>&nbsp;|&nbsp;<a href='ajax/admin_tool.aspx?DelTextSegment/1'>删除</a></td></tr>", r(0).Substring(0, r(0).IndexOf("<tr>", 4)))
        Assert.Equal({"it\'s second", "first|it's second"}, {r(1), r(2)})
    End Sub

    <Fact>
    Public Sub ParseStrAssemblyAndClearCacheServeThePages()
        File.WriteAllText(Site.TemplateFile("config", "skin.config"), "color=""dark blue"" size=3")
        Dim r = Calls("x", "parse_str|a=1&b=&c", "Assembly|skin.config", "getAttr|color", "mListAdd|size|4", "getAttr|size",
                      "cache.setCache|Menu|m", "cache.chkCache|menu", "clearCache|MENU", "cache.chkCache|menu")
        Assert.Equal({"a=1;b=;c=;", "", "dark blue", "", "4", "", "True", "", "False"}, r.Take(9))
    End Sub

    <Fact>
    Public Sub ClearPowerLogsTheManagerOut()
        Calls("x", "clearPower")
        Assert.Equal(1L, Site.Scalar("select count(*) from cms_Log where cms_des='用户：【admin】退出！' and cms_Name='admin'"))
    End Sub
End Class
