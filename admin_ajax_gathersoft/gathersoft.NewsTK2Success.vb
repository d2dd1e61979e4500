' Turns one fetched article page into a news record held in the newsItem hashtable. The title,
' optional picture, body, category, date, author, keywords, outline and source are each cut from
' the page text between start and end markers read from gES, then cleaned of HTML. When paging is
' on, the body of every further page is fetched and appended. The record goes to
' Collect.newsStorage only when both title and body are non-empty, and in either case an
' HTML-encoded summary is echoed inside a pre block.
Imports System.Web

Partial Public Class gathersoft
    '=================================
    '函数名：NewsTK2Success
    '作  用：新闻提取范例之一
    '=================================
    Public Sub NewsTK2Success(ByVal txt As String, ByVal url As String)
        Dim tid As Integer
        Dim tMappingData As Object, tit As String
        Dim allpage() As String
        Dim mstr, tText As String
        ' Keys are the Chinese field names passed to Collect.newsStorage, and fields that are
        ' never set stay absent from the table.
        Dim newsItem As Object = New Hashtable
        Dim desA, desB As String
        '设置 内容来自
        newsItem("来自") = url

        '截取标题START==================================================================
        tit = Collect.StrSlice(txt, gES("nameA"), gES("nameB"))
        '调用过滤关键词并赋值
        tit = Collect.filterWord(tit, 0)
        '调用清除HTML并赋值
        tit = Collect.RemoveHTMLCode(tit, "*")
        '赋值 标题
        newsItem("标题") = Trim(tit)
        '截取标题END====================================================================

        '截取图片START==================================================================
        '判断图片字段是否填写规则
        If gES.Exists("picB") Then
            '清空图片变量
            tit = ""
            '判断是否使用URL映射方式处理图片
            If gES("picmode") = 1 Then ' 使用下载方式二
                '使用图片映射
                tMappingData = Collect.CreateMappingFile(GP.ID)
                ' The picture is looked up by the article URL, and that entry is removed once it
                ' has been read.
                tit = tMappingData(url)
                Call tMappingData.Remove(url)
                tMappingData = Nothing
            Else '使用下载方式一
                allpage = ProImage(txt)
                allpage = Collect.paseAbsURI(allpage, url)
                tit = Collect.Pop(allpage)
            End If
            '设置图片和颜色
            newsItem("图片") = "颜色{taldebex:##}" & Collect.RemoveHTMLCode(tit, "*") & "{taldebex:#}宽x高"
        End If
        '截取图片END====================================================================

        '截取正文START==================================================================
        '赋值截取内容起止字符串
        desA = gES("desA")
        ' The markers are read once here because the paging loop below reuses them to cut the body
        ' from each extra page.
        desB = gES("desB")

        '判断正文字段是否填写规则
        If gES.Exists("desB") Then
            '执行截取内容
            tText = Collect.StrSlice(txt, desA, desB)

            '调用过滤关键词并清除HTML
            tText = Collect.RemoveHTMLCode(Collect.filterWord(tText, 1), gES("removecode"))
        Else
            ' An empty body alone does not skip the article, because with paging on the loop below
            ' adds a separator and page text, which makes tText non-empty.
            tText = ""
        End If

        '判断是否使用全文分页
        If gES("splay") = True Then
            '执行截取分页内容
            mstr = Collect.StrSlice(txt, gES("plistA"), gES("plistB"))

            '获取所有分页地址
            allpage = Collect.StrSplits(mstr, gES("plinkA"), gES("plinkB"))

            '检测是否采集全站
            If gES("isspecial") = True Then
                allpage = Collect.SpecialLinks(allpage, gES("linkRF"), gES("linkRR"))
            End If
            '取出重复数组
            allpage = Collect.array_unique(Collect.paseAbsURI(allpage, url))

            ' UBound of a zero-length array is -1, so the check below skips the loop when no page
            ' link is left.
            tit = UBound(allpage)

            If tit > -1 Then
                ' tit holds the highest index, so 1 is added to show the count: two links give
                ' UBound 1, and the message shows 2.
                Fun.echo("正在截取<font color=red>" & tit + 1 & "</font>页面上的文章内容，可能要花上1分钟。请稍候...<br />")
                ' Each page body is appended after the "#p#副标题#e#" separator, so a first-page body
                ' "A" and pages yielding "B" and "C" give "A#p#副标题#e#B#p#副标题#e#C".
                For tid = 0 To tit
                    '连接分页内容，去除两边空白
                    tText = Trim(tText) & "#p#副标题#e#" & Trim(Collect.RemoveHTMLCode(Collect.filterWord(Collect.StrSlice(Collect.GetHttpTextFile(allpage(tid), gES("charset")), desA, desB), 1), gES("removecode")))
                Next
            End If
        End If

        '检查是否需要替换在线管理站正文内查看外链转向
        If gES("ReplaceDesLink") <> "" Then
            ' Only the address part of each link (four or more characters) is replaced with the
            ' ReplaceDesLink value, and the tag text on either side is kept.
            tText = Fun.RegReplace(tText, "/(<a[\s\S]+?href=[""']?)([^""']{4,}?)([""'][\S\s]*?>[\S\s]*?<\/a>)/ig", "$1" & gES("ReplaceDesLink") & "$3")
        End If

        '截取所有图片地址
        tText = Collect.GetImgSrc(tText, url, "<img[\s\S]+?src=[""']?([^""']{4,}?)[""'][\S\s]*?[/]?>")

        '设置正文
        newsItem("正文") = tText
        '截取正文END====================================================================

        '写自定义记录
        mstr = "<pre>来源地址:" & HttpContext.Current.Server.HtmlEncode(url) & vbCrLf

        '检查是否采集到文章标题和正文，如果不包含则不添加到数据库
        If newsItem("标题") <> "" And tText <> "" Then
            '设置 分类名称
            If gES("autocls") = False Then '不使用分类映射
                ' This branch runs only when both the trimmed title and the body are non-empty;
                ' otherwise nothing is stored and only the skip reason is echoed.
                tit = gES("classid")
                newsItem("分类ID") = tit
                '从NewsClass.asp函数获取分类名
                newsItem("分类名") = Collect.NewsClassID2Name(tit, 1)
            Else '使用分类映射
                ' Without a category rule the category is guessed from the title, as products do.
                tit = newsItem("标题")
                If gES.Exists("clsA") Then
                    ' When a category rule exists, the text cut from the page replaces the title
                    ' as the input for classification and is also kept as the category name.
                    tit = Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("clsA"), gES("clsB")), "*")
                    newsItem("分类名") = tit
                End If
                newsItem("分类ID") = Collect.newssmartGeneralize(tit, newsItem("标题"))
            End If

            '设置 添加时间
            If gES.Exists("dateA") Then '使用截取到的时间
                tit = Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("dateA"), gES("dateB")), "*")
                ' A cut date that IsDate rejects, including an empty slice, falls back to the
                ' current time, so 日期 is set for every stored record.
                If IsDate(tit) Then
                    newsItem("日期") = Trim(tit)
                Else
                    newsItem("日期") = Now
                End If
            Else
                newsItem("日期") = Now
            End If

            '设置 作者
            If gES.Exists("authorA") Then
                ' The pattern turns each whitespace run and each | or / character into one space,
                ' and the same cleanup is used for keywords, outline and source.
                newsItem("作者") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("authorA"), gES("authorB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If

            '设置 关键字
            If gES.Exists("keysA") Then '截取关键字
                newsItem("关键字") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("keysA"), gES("keysB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If


            '设置 简述
            If gES.Exists("outlineA") Then
                newsItem("简述") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("outlineA"), gES("outlineB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If

            '设置 来源
            If gES.Exists("fromA") Then
                newsItem("来源") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("fromA"), gES("fromB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If

            '向数据库添加一个文章记录
            Collect.newsStorage(newsItem, 0, GP.mode)

            '写记录
            mstr = mstr & "标  题: " & HttpContext.Current.Server.HtmlEncode(CStr(newsItem("标题"))) & vbCrLf
            mstr = mstr & "分  类: " & HttpContext.Current.Server.HtmlEncode(CStr(newsItem("分类名"))) & vbCrLf
            mstr = mstr & "来  源: " & HttpContext.Current.Server.HtmlEncode(CStr(newsItem("来源"))) & vbCrLf
            mstr = mstr & "作  者: " & HttpContext.Current.Server.HtmlEncode(CStr(newsItem("作者"))) & vbCrLf
            mstr = mstr & "日  期: " & HttpContext.Current.Server.HtmlEncode(CStr(newsItem("日期"))) & vbCrLf
            mstr = mstr & "图  片: " & HttpContext.Current.Server.HtmlEncode(CStr(newsItem("图片"))) & vbCrLf
            mstr = mstr & "关键词: " & HttpContext.Current.Server.HtmlEncode(CStr(newsItem("关键字"))) & vbCrLf
            mstr = mstr & "简  述: " & HttpContext.Current.Server.HtmlEncode(newsItem("简述")) & vbCrLf
            mstr = mstr & "正  文: " & HttpContext.Current.Server.HtmlEncode(newsItem("正文")) & vbCrLf
        Else
            ' The reason depends on the title: if it is empty after Collect.trimall the message
            ' says there is no title, and otherwise it says there is no body.
            mstr = mstr & "忽略无效文章: " & HttpContext.Current.Server.HtmlEncode(CStr(newsItem("标题"))) & " 原因: " & IIf(Collect.trimall(newsItem("标题")) = "", "没有标题", "没有文章正文")
        End If

        ' Closes the pre block opened by the source line; the summary is echoed whether or not the
        ' article was stored.
        Call Fun.echo(mstr & "</pre>")
    End Sub

End Class
