' Generates static HTML list pages for the product categories under a chosen category, one page
' per request, and chains itself by URL until every category is done. The current position is read
' from Template.Arr, the category IDs come from Template.getTypeIds, and the list template is
' rendered and written to a file. The method then advances the page or category and calls
' makeNextChannel with the updated URL. Once the categories run out, makeType decides which
' generation routine is requested next.
Imports System.Web

Partial Public Class make

    ''' <summary>
    ''' Writes one page per call and passes the updated category index (channelIndex, 1-based) and page
    ''' number (pageNo) on in the next URL.
    ''' </summary>
    Sub MakeProductAllChannel()
		HttpContext.Current.Response.CacheControl="no-cache"
        HttpContext.Current.Server.ScriptTimeout=99999
		
        Dim channelIndex, pageNo, makeType, ChannelID, MaxPage, classId, filePath As String
        Dim ChannelList() As String
        Dim UbChannelList As String
        ' Slots 3 and 4 (root category and page limit) are copied unchanged into the next URL, so
        ' they persist across the whole chain.
        channelIndex = Template.Arr(1)
        pageNo = Template.Arr(2)
        ChannelID = Template.Arr(3)
        MaxPage = Template.Arr(4)
        makeType = Template.Arr(5)
        If fun.isNul(ChannelID) Then ChannelID = 0
        If fun.isNum(ChannelID) Then ChannelID = CLng(ChannelID) Else Fun.die("请选择图片分类")
        If fun.isNul(MaxPage) Then MaxPage = 0
        If fun.isNum(MaxPage) Then MaxPage = CLng(MaxPage) Else Fun.die("请输入数字。")
        ' A page limit is only accepted together with a specific category.
        If MaxPage > 0 And ChannelID = 0 Then Fun.die("请选择图片分类")
        If fun.isNum(channelIndex) Then channelIndex = CLng(channelIndex) Else channelIndex = 1
        If fun.isNum(pageNo) Then pageNo = CLng(pageNo) Else pageNo = 1
        ' MaxPage 0 means no limit; with MaxPage 3, a request for page 4 stops here.
        If CLng(MaxPage) >= CLng(pageNo) Or MaxPage = 0 Then
            ChannelList = Split(Template.getTypeIds(ChannelID, 2), ",")
            UbChannelList = UBound(ChannelList)
            ' With four entries (UBound 3), a channelIndex of 5 means every category is done.
            If CLng(channelIndex - 1) > CLng(UbChannelList) Then
                Fun.echo("已完成")
                if makeType = "site" Or makeType = "product" then call makeNextChannel(("<br/>" & Fun.getRunTime() & "<br/>"), 0, "?MakeProductAllArticle/////" & makeType & ".html")
				if makeType = "SiteDay" Or makeType = "ProductDay" then call makeNextChannel(("<br/>" & Fun.getRunTime() & "<br/>"), 0, "?MakeProductDaysView/1////" & makeType & ".html")
            Else
                classId = ChannelList(channelIndex - 1)
                ' An entry of "0" is skipped by moving one index forward, but only when a later
                ' entry exists.
                If classId = "0" AndAlso channelIndex <= CLng(UbChannelList) Then channelIndex = channelIndex + 1 : classId = ChannelList(channelIndex - 1)
                If Fun.isNul(classId) Then Fun.echo("分类丢失") : Exit Sub
                ' Sets the request path that parseIndex renders against; it is cleared again after
                ' the file is written.
                Template.requestArrey("product/list/" & classId & "/" & pageNo)
                Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.ProductTemplatePath)
                ' Page 1 is written as classId.html and later pages go under a classId folder.
                If pageNo = 1 Then
                    filePath = "/" & Template.sitePath & "product/list/" & classId & ".html"
                Else
                    filePath = "/" & Template.sitePath & "product/list/" & classId & "/" & pageNo & ".html"
                End If
                ' Uses allPages from this render, so with allPages 3 and pageNo 3 the next request
                ' starts the next category at page 1.
                If pageNo >= Template.allPages Then
                    channelIndex = channelIndex + 1
                    pageNo = 1
                Else
                    pageNo = pageNo + 1
                End If
                Template.createTextFile(Template.content, filePath, "")
                fun.echo("已生成栏目页：<a href='" & filePath & "' target=""_blank"">" & filePath & "</a><br/>")
                Template.requestArrey("")
                ' Reusing Template.Arr(0) as the action makes the next request run this method
                ' again.
                Call makeNextChannel(("<br/>" & Fun.getRunTime() & "<br/>暂停1秒后继续生成"), 0, "?" & Template.Arr(0) & "/" & channelIndex & "/" & pageNo & "/" & Template.Arr(3) & "/" & Template.Arr(4) & "/" & makeType & ".html")
            End If
        Else
            fun.echo("部分栏目页已生成")
        End If
    End Sub

    
End Class
