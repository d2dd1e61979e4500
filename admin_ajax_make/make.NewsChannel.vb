Imports System.Web
Partial Public Class make

'--------------------新闻分页所有栏目更新------------------------
Sub MakeNewsAllChannel()
    Dim jumpurl, pagea, typeids, runpage, rootpath, example, type, typeid, maxIndex As String
    Dim keep As Boolean
    Dim sql() As String
    HttpContext.Current.Response.CacheControl = "no-cache" '设置程序不缓存
    HttpContext.Current.Server.ScriptTimeout = 99999
    keep = True
    jumpurl = ""
    pagea = template.Arr(1)
    example = template.Arr(2)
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
        jumpurl = "请选择新闻分类"
    End If

    '------------------------------------------------------------
    If fun.isNul(runpage) Then
        runpage = 0
    End If
    If fun.isNum(runpage) Then
        runpage = CLng(runpage)
    Else
        keep = False
        jumpurl = "请输入数字"
    End If

    ' A page limit only makes sense with a chosen category, so a limit with typeids 0 is rejected.
    If keep AndAlso (runpage > 0 And typeids = 0) Then
        keep = False
        jumpurl = "请选择新闻分类"
    End If

    '------------------------------------------------------------
    If keep Then
        If fun.isNum(pagea) Then
            pagea = CLng(pagea)
        Else
            pagea = 1
        End If

        If fun.isNum(example) Then
            example = CLng(example)
        Else
            example = 1
        End If


        ' runpage is the highest page number to build in each category, and 0 means no limit; once
        ' example passes it, generation stops here.
        If CLng(runpage) >= CLng(example) Or runpage = 0 Then

            '总分类
            sql = Split(template.getTypeIds(typeids, 1), ",")
            maxIndex = UBound(sql)
            '如果分类序列号大于最大新闻分类id就结束
            If CLng(pagea - 1) > CLng(maxIndex) Then
                Fun.echo("已完成")
                If type = "site" Or type = "news" Then
                    Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, "?MakeNewsAllArticle/////" & type & ".html")
                End If
                If type = "SiteDay" Or type = "NewsDay" Then
                    Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, "?MakeNewsDaysView/1////" & type & ".html")
                End If
            Else

                typeid = sql(pagea - 1)
                ' A "0" entry is skipped by moving one position forward.
                If typeid = "0" AndAlso pagea <= CLng(maxIndex) Then
                    pagea = pagea + 1
                    typeid = sql(pagea - 1)
                End If

                If Fun.isNul(typeid) Then
                    fun.echo("分类丢失")
                Else

                    template.requestArrey("news/list/" & typeid & "/" & example)
                    template.parseIndex("/" & template.sitePath & "template/" & template.defaultTemplate & "/" & template.templateFileFolder & "/" & template.NewsTemplatePath)

                    If example = 1 Then
                        rootpath = ("/" & template.sitePath & "news/list/" & typeid & ".html")
                    Else
                        rootpath = ("/" & template.sitePath & "news/list/" & typeid & "/" & example & ".html")
                    End If
                    ' After the category's last page, move to the next category and restart at
                    ' page 1.
                    If example >= template.allPages Then
                        pagea = pagea + 1
                        example = 1
                    Else
                        example = example + 1
                    End If
                    call template.createTextFile(template.Content, rootpath)

                    Fun.echo("已生成栏目页：<a href='" & rootpath & "' target=""_blank"">" & rootpath & "</a><br/>")
                    ' The URL segments must stay in the same order as template.Arr(1) to Arr(5),
                    ' because the next request reads its state back from them.
                    Call makeNextChannel("<br/>" & Fun.getRunTime & "<br/>暂停1秒后继续生成", 0, "?MakeNewsAllChannel/" & pagea & "/" & example & "/" & typeids & "/" & runpage & "/" & type & ".html")
                End If
            End If
        Else
            fun.echo("部分栏目页已生成")
        End If
    Else
        fun.echo(jumpurl)
    End If
End Sub
End Class
