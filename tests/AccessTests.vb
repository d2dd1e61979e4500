Imports Xunit

<Collection("site")>
Public Class AccessTests
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    Private ReadOnly Property MenuFile As String
        Get
            Return Site.TemplateFile("config", "selfmenu.xml")
        End Get
    End Property

    <Fact>
    Public Sub RequestWithoutAValidCheckCookieIsRefusedAndChangesNothing()
        ' The log count is taken before the call and compared after it, so the test fails if a
        ' refused request still adds a row to cms_Log.
        Dim logs = Site.Scalar("select count(*) from cms_Log")
        ' Only the False argument differs from the manager request below, and the reply here is
        ' the not-logged-in message rather than "True".
        Assert.Equal("没有权限,请先登录!", Site.Request("common", "modifyMenu", False, "menustr", "Refused,/refused"))
        ' The menu file need not exist; the test passes unless the file exists and holds the
        ' refused entry.
        Assert.False(File.Exists(MenuFile) AndAlso File.ReadAllText(MenuFile).Contains("Refused"))
        Assert.Equal(logs, Site.Scalar("select count(*) from cms_Log"))
    End Sub

    ' 014 modifyMenu: the menu file is rewritten once and the action logged once.
    <Fact>
    Public Sub ModifyMenuRewritesSelfMenuForAManager()
        Assert.Equal("True", Site.Request("common", "modifyMenu", "menustr", "Home,/index.html|News,/news/"))
        Dim xml = File.ReadAllText(MenuFile)
        ' Each "name,link" pair of the pipe-separated menustr becomes a name element and a link
        ' element, each in CDATA and joined by CRLF.
        Assert.Contains("<name><![CDATA[News]]></name>" & vbCrLf & "<link><![CDATA[/news/]]></link>", xml)
        Assert.Equal(1L, Site.Scalar("select count(*) from cms_Log where cms_des='首页→快捷菜单→修改' and cms_Name='admin'"))
    End Sub
End Class
