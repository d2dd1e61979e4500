Imports System.Web

Partial Public Class make

    ''' <summary>
    ''' Writes one page per call and passes the updated category index (MaxCount, 1-based) and page
    ''' number (PageSize) on in the next URL.
    ''' </summary>
    Sub MakeProductAllChannel()
		HttpContext.Current.Response.CacheControl="no-cache"
        HttpContext.Current.Server.ScriptTimeout=99999
		
		Dim tmp_echo As String
		tmp_echo=""
        Dim MaxCount, PageSize, Channel, ChannelID, MaxPage, ChannelName, Parent As String
        Dim ChannelList() As String
        Dim UbChannelList As String
        MaxCount = Template.Arr(1)
        PageSize = Template.Arr(2)
        ChannelID = Template.Arr(3)
        MaxPage = Template.Arr(4)
        Channel = Template.Arr(5)
        If fun.isNul(ChannelID) Then ChannelID = 0
        If fun.isNum(ChannelID) Then ChannelID = CLng(ChannelID) Else Fun.die("请选择图片分类")
        If fun.isNul(MaxPage) Then MaxPage = 0
        If fun.isNum(MaxPage) Then MaxPage = CLng(MaxPage) Else Fun.die("请输入数字。")
        If MaxPage > 0 And ChannelID = 0 Then Fun.die("请选择图片分类")
        If fun.isNum(MaxCount) Then MaxCount = CLng(MaxCount) Else MaxCount = 1
        If fun.isNum(PageSize) Then PageSize = CLng(PageSize) Else PageSize = 1
        ' A MaxPage of 0 means no page cap. With MaxPage 3, pages 1 to 3 are written, then it
        ' stops.
        If CLng(MaxPage) >= CLng(PageSize) Or MaxPage = 0 Then
            ChannelList = Split(Template.getTypeIds(ChannelID, 2), ",")
            UbChannelList = UBound(ChannelList)
            ' With four entries (UBound 3), a MaxCount of 5 means every category is done.
            If CLng(MaxCount - 1) > CLng(UbChannelList) Then
                Fun.echo("已完成")
                if Channel = "site" Or Channel = "product" then call makeNextChannel(("<br/>" & Fun.getRunTime() & "<br/>"), 0, "?MakeProductAllArticle/////" & Channel & ".html")
				if Channel = "SiteDay" Or Channel = "ProductDay" then call makeNextChannel(("<br/>" & Fun.getRunTime() & "<br/>"), 0, "?MakeProductDaysView/1////" & Channel & ".html")
            Else
                ChannelName = ChannelList(MaxCount - 1)
                ' An entry of "0" is skipped by moving one position on.
                If ChannelName = "0" AndAlso MaxCount <= CLng(UbChannelList) Then MaxCount = MaxCount + 1 : ChannelName = ChannelList(MaxCount - 1)
                If Fun.isNul(ChannelName) Then Fun.echo("分类丢失") : Exit Sub
                Template.requestArrey("product/list/" & ChannelName & "/" & PageSize)
                Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.ProductTemplatePath)
                ' Page 1 is written as the category's own file, and later pages go under its
                ' folder.
                If PageSize = 1 Then
                    Parent = "/" & Template.sitePath & "product/list/" & ChannelName & ".html"
                Else
                    Parent = "/" & Template.sitePath & "product/list/" & ChannelName & "/" & PageSize & ".html"
                End If
                ' After the last page, move to the next category and restart at page 1.
                If PageSize >= Template.allPages Then
                    MaxCount = MaxCount + 1
                    PageSize = 1
                Else
                    PageSize = PageSize + 1
                End If
                Template.createTextFile(Template.content, Parent, "")
                fun.echo("已生成栏目页：<a href='" & Parent & "' target=""_blank"">" & Parent & "</a><br/>")
                Template.requestArrey("")
                Call makeNextChannel(("<br/>" & Fun.getRunTime() & "<br/>暂停1秒后继续生成"), 0, "?" & Template.Arr(0) & "/" & MaxCount & "/" & PageSize & "/" & Template.Arr(3) & "/" & Template.Arr(4) & "/" & Channel & ".html")
            End If
        Else
            fun.echo("部分栏目页已生成")
        End If
    End Sub

    
End Class
