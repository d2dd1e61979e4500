' Builds the paginated news category list pages one page per request, carrying its progress
' between requests in the page address. Category index, page number, root category, page limit and
' run type come from template.Arr. Each pass validates them, takes category ids from
' template.getTypeIds, renders the current page through the news template and writes it to disk.
' makeNextChannel then calls this routine again with the advanced index and page; after the last
' category it moves on to article or daily-view generation, depending on the run type.
Imports System.Web
Partial Public Class make

'--------------------新闻分页所有栏目更新------------------------
Sub MakeNewsAllChannel()
    Dim msg, channelIndex, typeids, runpage, filePath, pageNo, type, typeid, maxIndex As String
    Dim keep As Boolean
    Dim classIds() As String
    HttpContext.Current.Response.CacheControl = "no-cache" '设置程序不缓存
    HttpContext.Current.Server.ScriptTimeout = 99999
    keep = True
    msg = ""
    channelIndex = template.Arr(1)
    pageNo = template.Arr(2)
    typeids = template.Arr(3)
    runpage = template.Arr(4)
    type = template.Arr(5)
    '------------------------------------------------------------
    If fun.isNul(typeids) Then
        typeids = 0
    End If
    If fun.isNum(typeids) Then
        typeids = CLng(typeids)
    Else
        keep = False
        msg = "请选择新闻分类"
    End If

    '------------------------------------------------------------
    If fun.isNul(runpage) Then
        runpage = 0
    End If
    If fun.isNum(runpage) Then
        runpage = CLng(runpage)
    Else
        keep = False
        msg = "请输入数字"
    End If

    ' A page limit only makes sense for a chosen category, so a positive limit with root 0 is
    ' rejected.
    If keep AndAlso (runpage > 0 And typeids = 0) Then
        keep = False
        msg = "请选择新闻分类"
    End If

    '------------------------------------------------------------
    If keep Then
        If fun.isNum(channelIndex) Then
            channelIndex = CLng(channelIndex)
        Else
            channelIndex = 1
        End If

        If fun.isNum(pageNo) Then
            pageNo = CLng(pageNo)
        Else
            pageNo = 1
        End If


        ' runpage is the highest page number to build in each category, and 0 means no limit; once
        ' pageNo passes it, generation stops here.
        If CLng(runpage) >= CLng(pageNo) Or runpage = 0 Then

            '总分类
            classIds = Split(template.getTypeIds(typeids, 1), ",")
            ' channelIndex is 1-based against this 0-based array: with ids "3,5,8", maxIndex is 2,
            ' so index 4 gives 4-1 > 2 and the run is complete.
            maxIndex = UBound(classIds)
            '如果分类序列号大于最大新闻分类id就结束
            If CLng(channelIndex - 1) > CLng(maxIndex) Then
                Fun.echo("已完成")
                If type = "site" Or type = "news" Then
                    Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, "?MakeNewsAllArticle/////" & type & ".html")
                End If
                If type = "SiteDay" Or type = "NewsDay" Then
                    Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, "?MakeNewsDaysView/1////" & type & ".html")
                End If
            Else

                typeid = classIds(channelIndex - 1)
                ' A "0" entry is skipped by moving one slot ahead, and the bound check keeps that
                ' slot inside the array; only a single "0" in a row is skipped.
                If typeid = "0" AndAlso channelIndex <= CLng(maxIndex) Then
                    channelIndex = channelIndex + 1
                    typeid = classIds(channelIndex - 1)
                End If

                If Fun.isNul(typeid) Then
                    fun.echo("分类丢失")
                Else

                    template.requestArrey("news/list/" & typeid & "/" & pageNo)
                    template.parseIndex("/" & template.sitePath & "template/" & template.defaultTemplate & "/" & template.templateFileFolder & "/" & template.NewsTemplatePath)

                    ' The first page is written as the category's own file, and later pages go
                    ' into a folder named after the category.
                    If pageNo = 1 Then
                        filePath = ("/" & template.sitePath & "news/list/" & typeid & ".html")
                    Else
                        filePath = ("/" & template.sitePath & "news/list/" & typeid & "/" & pageNo & ".html")
                    End If
                    ' With allPages 3, the pages go 1, 2, 3 and then the next category starts at
                    ' page 1. filePath already holds the current page, so advancing before the
                    ' write does not change the target.
                    If pageNo >= template.allPages Then
                        channelIndex = channelIndex + 1
                        pageNo = 1
                    Else
                        pageNo = pageNo + 1
                    End If
                    call template.createTextFile(template.Content, filePath)

                    Fun.echo("已生成栏目页：<a href='" & filePath & "' target=""_blank"">" & filePath & "</a><br/>")
                    Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>暂停1秒后继续生成", 0, "?MakeNewsAllChannel/" & channelIndex & "/" & pageNo & "/" & typeids & "/" & runpage & "/" & type & ".html")
                End If
            End If
        Else
            fun.echo("部分栏目页已生成")
        End If
    Else
        fun.echo(msg)
    End If
End Sub
End Class
