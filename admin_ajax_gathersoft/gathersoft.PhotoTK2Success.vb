' Turns one fetched photo detail page into a record of named fields, stores it and prints an HTML
' report of what was captured. Title, cover picture, picture group, body and optional metadata are
' each cut from the page text between start and end markers read from gES. Picture links are made
' absolute against the page url and de-duplicated. In split mode each big-picture link is fetched
' as its own page. Storage and the field report happen only when a title was found.
Imports System.Web

Partial Public Class gathersoft
    Public Sub PhotoTK2Success(ByVal txt As String, ByVal url As String)
        Dim i As Integer
        Dim mapping As Object
        Dim tmpTxt As String
        Dim PicList() As String
        Dim PicSmall() As String
        Dim strTxt As String
        ' Each field is stored under a Chinese key, and the storage call and the report below read
        ' the same keys.
        Dim photoItem As Object = New Hashtable
        Dim strTemp As String = ""
        photoItem("来自") = url
        ' The title is the text between the nameA and nameB markers, word-filtered and stripped of
        ' all HTML.
        tmpTxt = Collect.StrSlice(txt, gES("nameA"), gES("nameB"))
        tmpTxt = Collect.filterWord(tmpTxt, 0)
        tmpTxt = Collect.RemoveHTMLCode(tmpTxt, "*")
        photoItem("标题") = Trim(tmpTxt)
        ' A cover picture is captured only when a picB rule exists; otherwise photoItem("图片")
        ' stays empty until the group string overwrites it.
        If gES.Exists("picB") Then
            tmpTxt = ""
            If gES("picmode") = 1 Then
                mapping = Collect.CreateMappingFile(GP.ID)
                ' In mapping mode the picture is found under the item's url, as the list page stored
                ' it, and the entry is removed once it has been read.
                tmpTxt = mapping(url)
                mapping.Remove(url)
                mapping = Nothing
            Else
                ' Otherwise the images come from the detail page itself, are made absolute, and
                ' Collect.Pop supplies the single cover value.
                PicList = ProImage(txt)
                PicList = Collect.paseAbsURI(PicList, url)
                tmpTxt = Collect.Pop(PicList)
            End If
            photoItem("图片") = Collect.RemoveHTMLCode(tmpTxt, "*")
        End If
        ' In split mode these markers cut the big picture out of each fetched link page; otherwise
        ' they split big-picture links straight from the detail page.
        Dim PicBigA As String = gES("PicBigA")
        Dim PicBigB As String = gES("PicBigB")
        If gES("splay") = True Then
            strTxt = Collect.StrSlice(txt, gES("plistA"), gES("plistB"))
            PicList = Collect.StrSplits(strTxt, gES("plinkA"), gES("plinkB"))
            PicSmall = Collect.StrSplits(strTxt, gES("PicSmallA"), gES("PicSmallB"))
            If gES("isspecial") = True Then
                PicList = Collect.SpecialLinks(PicList, gES("linkRF"), gES("linkRR"))
            End If
            ' tmpTxt now holds the upper bound, not text: for 3 unique links it is "2", the loop
            ' runs 0 to 2, and the message reports 3 pages.
            PicList = Collect.array_unique(Collect.paseAbsURI(PicList, url))
            tmpTxt = UBound(PicList)
            PicSmall = Collect.array_unique(Collect.paseAbsURI(PicSmall, url))
            Dim PicSmallCount As String = UBound(PicSmall)
            ' Big pictures and thumbnails are paired by index, so the counts must match after
            ' de-duplication; a mismatch ends the method without storing anything.
            If tmpTxt = PicSmallCount Then
                If tmpTxt > -1 Then
                    strTemp = ""
                    Fun.echo("正在截取<font color=red>" & tmpTxt + 1 & "</font>页面上的图片内容，可能要花上1分钟。请稍候...<br />")
                    For i = 0 To tmpTxt
                        ' Only the first entry carries the cover picture, in its final slot; later
                        ' entries are joined to it with the {taldebex:###} separator, e.g. two
                        ' links give "entry0{taldebex:###}entry1".
                        If i = 0 Then
                            ' Each link is downloaded with the configured charset, and the
                            ' big-picture slice is word-filtered and cleaned by the removecode
                            ' rule before the thumbnail is appended.
                            strTemp = strTemp & "颜色{taldebex:##}" & Collect.RemoveHTMLCode(Collect.filterWord(Collect.StrSlice(Collect.GetHttpTextFile(PicList(i), gES("charset")), PicBigA, PicBigB), 1), gES("removecode")) & "{taldebex:#}宽x高{taldebex:##}" & PicSmall(i) & "{taldebex:#}宽x高{taldebex:##}{taldebex:#}宽x高{taldebex:##}" & photoItem("图片") & "{taldebex:#}宽x高"
                        Else
                            strTemp = strTemp & "{taldebex:###}"
                            strTemp = strTemp & "颜色{taldebex:##}" & Collect.RemoveHTMLCode(Collect.filterWord(Collect.StrSlice(Collect.GetHttpTextFile(PicList(i), gES("charset")), PicBigA, PicBigB), 1), gES("removecode")) & "{taldebex:#}宽x高{taldebex:##}" & PicSmall(i) & "{taldebex:#}宽x高"
                        End If
                    Next
                End If
            Else
                Fun.echo("大图片组与小图片组的数目不相等")
                Exit Sub
            End If
        Else
            ' Without split mode no pages are fetched and the thumbnail slot is left empty in
            ' every entry.
            PicList = Collect.StrSplits(txt, PicBigA, PicBigB)
            PicList = Collect.array_unique(Collect.paseAbsURI(PicList, url))
            tmpTxt = UBound(PicList)
            For i = 0 To tmpTxt
                If i = 0 Then
                    strTemp = strTemp & "颜色{taldebex:##}" & PicList(i) & "{taldebex:#}宽x高{taldebex:##}{taldebex:#}宽x高{taldebex:##}{taldebex:#}宽x高{taldebex:##}" & photoItem("图片") & "{taldebex:#}宽x高"
                Else
                    strTemp = strTemp & "{taldebex:###}"
                    strTemp = strTemp & "颜色{taldebex:##}" & PicList(i) & "{taldebex:#}宽x高{taldebex:##}{taldebex:#}宽x高"
                End If
            Next
        End If

        ' The cover value set earlier is replaced here and survives only inside the first entry of
        ' the group string.
        photoItem("图片") = strTemp
        '-----------------------------------------------
        photoItem("正文") = Collect.GetImgSrc(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("desA"), gES("desB")), "*"), url, "<img[\s\S]+?src=[""']?([^""']{4,}?)[""'][\S\s]*?[/]?>")
        '-----------------------------------------------
        strTxt = "<pre>来源地址: " & HttpContext.Current.Server.HtmlEncode(url) & vbCrLf
        '-----------------------------------------------
        If photoItem("标题") <> "" Then
            '分类检测
            If gES("autocls") = False Then
                ' With automatic categorising off, the configured class id is used, and the
                ' category name is looked up from it.
                tmpTxt = gES("classid")
                photoItem("分类ID") = tmpTxt
                photoItem("分类名") = Collect.NewsClassID2Name(tmpTxt, 5)
            Else
                ' Without a category rule the category is guessed from the title, as products do.
                tmpTxt = photoItem("标题")
                If gES.Exists("clsA") Then
                    tmpTxt = Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("clsA"), gES("clsB")), "*")
                    photoItem("分类名") = tmpTxt
                End If
                ' The category id is derived from either the sliced category text or the title,
                ' together with the title.
                photoItem("分类ID") = Collect.newssmartGeneralize(tmpTxt, photoItem("标题"))
            End If
            '  -----------------------------------------------
            If gES.Exists("dateA") Then
                tmpTxt = Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("dateA"), gES("dateB")), "*")
                ' Text that does not parse as a date is replaced by the current time, so a stored
                ' item always has a date.
                If IsDate(tmpTxt) Then
                    photoItem("日期") = tmpTxt
                Else
                    photoItem("日期") = Now
                End If
            Else
                photoItem("日期") = Now
            End If
            '  -----------------------------------------------
            If gES.Exists("authorA") Then
                ' Author, keywords, outline and source all get the same cleanup: HTML stripped,
                ' then a RegReplace pattern that targets whitespace runs and | or / characters,
                ' replacing them with spaces.
                photoItem("作者") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("authorA"), gES("authorB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If
            '  -----------------------------------------------
            If gES.Exists("keysA") Then
                photoItem("关键字") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("keysA"), gES("keysB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If
            If gES.Exists("outlineA") Then
                photoItem("简述") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("outlineA"), gES("outlineB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If
            If gES.Exists("fromA") Then
                photoItem("来源") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("fromA"), gES("fromB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If
            '   -----------------------------------------------
            Collect.PhotoStorage(photoItem, 0, GP.mode)

            strTxt = strTxt & "标  题: " & HttpContext.Current.Server.HtmlEncode(photoItem("标题")) & vbCrLf
            strTxt = strTxt & "分  类: " & HttpContext.Current.Server.HtmlEncode(photoItem("分类名")) & vbCrLf
            strTxt = strTxt & "来  源: " & HttpContext.Current.Server.HtmlEncode(photoItem("来源")) & vbCrLf
            strTxt = strTxt & "作  者: " & HttpContext.Current.Server.HtmlEncode(photoItem("作者")) & vbCrLf
            ' CStr is needed because the date is either the sliced string or a Date from Now.
            strTxt = strTxt & "日  期: " & HttpContext.Current.Server.HtmlEncode(CStr(photoItem("日期"))) & vbCrLf
            strTxt = strTxt & "图  片: " & HttpContext.Current.Server.HtmlEncode(photoItem("图片")) & vbCrLf
            strTxt = strTxt & "关键词: " & HttpContext.Current.Server.HtmlEncode(photoItem("关键字")) & vbCrLf
            strTxt = strTxt & "简  述: " & HttpContext.Current.Server.HtmlEncode(photoItem("简述")) & vbCrLf
            strTxt = strTxt & "正  文: " & HttpContext.Current.Server.HtmlEncode(photoItem("正文")) & vbCrLf
        Else
            strTxt = strTxt & "忽略无效文章: " & HttpContext.Current.Server.HtmlEncode(photoItem("标题")) & " 原因: " & IIf(Collect.trimall(photoItem("标题")) = "", "没有标题", "没有文章正文")
        End If
        ' The report opened with a pre tag in the url line is closed here for both the stored and
        ' the skipped case.
        Fun.echo(strTxt & "</pre>")
    End Sub
End Class
